' Draws and edits a trading-signal marker on a chart: a filled triangle whose apex sits at a
' time-based ordinal and a price, with the base below the apex for long signals and above it for
' short ones. Persistent state lives in a CDrawSettingsSignal object, which stores a date, and the
' date is converted to and from the ordinal through moDP for the current period and compression.
' CalcDeviceCoords turns the ordinal, price and width into three pixel vertices, which Draw,
' DoSelection and DrawSelection all read; MouseMove reshapes those vertices directly, and
' CalcUserCoords carries the change back. Initialize must supply the picture and moDP first,
' because drawing, hit testing and mouse handling all exit while either is Nothing. A drag is
' MouseDown (hit test and snapshot), MouseMove (XOR rubber-banding) and then MouseUp (erase,
' round, redraw in copy mode, raise GraphChange).
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Exposes the class to COM under fixed class and interface GUIDs, so these values must stay the
''' same for existing COM clients to keep binding to it.
''' </summary>
<ComClass("CC5B85FB-90B8-4A41-8ED0-C508F52D9B0B", "81B7EE79-8DC7-4673-B0D4-6912F0095B1A")> _
Public Class CDrawSignal
    Inherits CGraphBase

#Region "Enums"

    ''' <summary>
    ''' Property IDs accepted by GetProperties and SetProperties; besides these, both methods also
    ''' accept the negative IDs -9999, -9998, -9997, -9993 and -9992 for chart zone, period,
    ''' compression, exchange and show-across-timeframes.
    ''' </summary>
    Enum enuSignalProp
        enuSignalPropSignal = 0 'enuSignals
        enuSignalPropDate1 = 1
        enuSignalPropPrice1 = 2
        enuSignalPropWidth = 3
        enuSignalPropNoClip = 4
        enuSignalPropReal = 5
        enuSignalPropTag = 6
    End Enum

#End Region

#Region "Constants"

    ''' <summary>
    ''' CalcDeviceCoords and MouseMove use this factor as height = base * 1.2, so a 10-pixel base
    ''' gives a 12-pixel tall triangle, and a dragged apex 24 pixels from the base gives a 20-pixel
    ''' base.
    ''' </summary>
    Const SIG_RATIO As Single = 1.2 ' Ratio of triangle height to base

#End Region

#Region "Local variables"
    'picture being drawn on, required for proper coordinate conversion
    Private moPCD As IOTPicture
    ''' <summary>
    ''' True while a drag that hit the signal is in progress; it switches Draw and DrawSelection to
    ''' the XOR pen, lets MouseMove act, and stops Draw from recomputing vertices that MouseMove is
    ''' editing.
    ''' </summary>
    Private mbMouseIn As Boolean
    ''' <summary>
    ''' Which handle the current drag grabbed, set by MouseDown from DoSelection and reset to none
    ''' by MouseUp.
    ''' </summary>
    Private mnSelect As enuSelect
    Private mbSelected As Boolean

    'Real or placeholder signal
    Private mbRealSignal As Boolean

    'Current signal geometry
    Private mfX1 As Single ' TimeBasedOrdinal
    ''' <summary>
    ''' Price of the apex in user coordinates; CalcDeviceCoords skips its work when this, mfX1 or
    ''' the width is zero.
    ''' </summary>
    Private mfY1 As Single

    'Device coordinates
    Private mfDevX1 As Single
    ''' <summary>
    ''' Apex (point 1) and the two base corners (points 2 and 3) in pixels; corners 2 and 3 always
    ''' share one Y after CalcDeviceCoords, and corner 2 is the left one.
    ''' </summary>
    Private mfDevY1 As Single
    Private mfDevX2 As Single
    Private mfDevY2 As Single
    Private mfDevX3 As Single
    Private mfDevY3 As Single

    'Original signal geometry
    Private mfX1Orig As Single
    ''' <summary>
    ''' Snapshot taken by MouseDown so that MouseUp raises GraphChange only when the ordinal, price
    ''' or width really changed.
    ''' </summary>
    Private mfY1Orig As Single
    Private mfWidthOrig As Single

    'Prev. coordinates
    Private mfX As Single
    ''' <summary>
    ''' Last mouse position in user coordinates; the whole-signal move in MouseMove adds the
    ''' difference from this point, then stores the new point.
    ''' </summary>
    Private mfY As Single
    ''' <summary>
    ''' Last view origin and size passed to Draw or MouseDown, kept so MouseUp can redraw with the
    ''' same values.
    ''' </summary>
    Private mfOri_X As Single
    Private mfOri_Y As Single
    Private mfWidth As Single
    Private mfHeight As Single

    'The settings for this signal
    Private moSettings As CDrawSettingsSignal

    ''' <summary>
    ''' Hit-test results from DoSelection: one of the three vertex handles, the whole body, or
    ''' nothing.
    ''' </summary>
    Private Enum enuSelect
        enuSelectNone = 0
        enuSelectPoint1 = 1
        enuSelectPoint2 = 2
        enuSelectPoint3 = 3
        enuSelectAll = 4
    End Enum

#End Region

#Region "IOTGraph"
    Public Overrides ReadOnly Property Name() As String
        Get
            'used in error messages
            Dim sNativeInfo As String = String.Empty
            ' Every member that uses this pattern catches only exceptions for which
            ' FilterNativeException returns True, after it has filled sNativeInfo; it then logs
            ' them and returns the default value, and any other exception propagates.
            Try
                Dim sName As String
                sName = "CDrawSignal: "
                If Not moDP Is Nothing Then
                    ' The symbol is appended only when moDP exists, so before Initialize the name
                    ' is just the prefix.
                    sName = sName & moDP.Symbol
                End If
                Name = sName
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Function GetProperties(ByVal nPropId As Short) As Object
        Dim sNativeInfo As String = String.Empty
        Try
            ' IDs not listed fall through to Case Else and return 0.
            Select Case nPropId
                Case enuSignalProp.enuSignalPropSignal
                    GetProperties = moSettings.nSignal
                Case enuSignalProp.enuSignalPropDate1
                    GetProperties = moSettings.dX1
                Case enuSignalProp.enuSignalPropPrice1
                    GetProperties = moSettings.fY1
                Case enuSignalProp.enuSignalPropWidth
                    GetProperties = moSettings.fWidth
                Case enuSignalProp.enuSignalPropNoClip
                    GetProperties = moSettings.bNoClip
                Case enuSignalProp.enuSignalPropReal
                    GetProperties = mbRealSignal
                Case enuSignalProp.enuSignalPropTag
                    GetProperties = moSettings.lTag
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
                Case Else
                    GetProperties = 0
            End Select
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub SetProperties(ByVal nPropID As Short, ByVal Value As Object)
        Dim sNativeInfo As String = String.Empty
        Try
            Select Case nPropID
                Case enuSignalProp.enuSignalPropSignal
                    ' With Option Strict Off, each Object value is converted implicitly to the
                    ' field type, so a value that cannot convert throws here and goes to the
                    ' handler below.
                    moSettings.nSignal = Value
                Case enuSignalProp.enuSignalPropDate1
                    moSettings.dX1 = Value
                Case enuSignalProp.enuSignalPropPrice1
                    moSettings.fY1 = Value
                Case enuSignalProp.enuSignalPropWidth
                    moSettings.fWidth = Value
                Case enuSignalProp.enuSignalPropTag
                    moSettings.lTag = Value
                Case enuSignalProp.enuSignalPropNoClip
                    moSettings.bNoClip = Value
                Case enuSignalProp.enuSignalPropReal
                    mbRealSignal = Value
                ' The chart zone is the only entry cast explicitly, so Value must already hold
                ' that enum type for DirectCast to succeed.
                Case -9999
                    moSettings.nChartZone = DirectCast(Value, enuPCDChartZone)
                Case -9998
                    moSettings.nPeriod = Value
                Case -9997
                    moSettings.nCompression = Value
                Case -9993
                    moSettings.sTPExchange = Value
                Case -9992
                    moSettings.bShowAcrossTimeframes = Value
                ' Unknown property IDs are ignored without error.
                Case Else

            End Select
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

    Public Overrides Sub SetTag(ByVal Value As Object)
        Dim sNativeInfo As String = String.Empty
        Try
            moSettings.lTag = Value
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property Type() As enuGraphType
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Type = moSettings.GraphType
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Property Selected() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' The setter writes mbSelected, which drives DrawSelection and IsEmpty.
                Selected = mbSelected
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' Redraws the handles only when the selection state actually changes, so setting the
            ' same value twice draws nothing.
            Dim bChanged As Boolean
            bChanged = (mbSelected <> Value)
            mbSelected = Value
            If bChanged Then Call DrawSelection()
        End Set
    End Property

    Public Overrides Function GetSettings() As Byte()
        Dim sNativeInfo As String = String.Empty
        Try
            ' An empty signal serializes as Nothing instead of a settings blob.
            If IsEmpty Then
                GetSettings = Nothing
                Exit Function
            End If

            'Calculate the actual X1 if possible
            If Not moDP Is Nothing Then
                ' The ordinal is turned back into a date only while the chart shows the period and
                ' compression the signal was placed on, since an ordinal from another timeframe
                ' would map to the wrong date; otherwise the stored date is kept.
                If moDP.Periodicity = moSettings.nPeriod AndAlso moDP.Compression = moSettings.nCompression Then
                    moSettings.dX1 = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                End If
                ' Price needs no conversion, so it is copied regardless of timeframe.
                moSettings.fY1 = mfY1
            End If

            GetSettings = moSettings.WriteToBinary
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub SetSettings(ByVal Value As Byte())
        Dim sNativeInfo As String = String.Empty
        Try
            ' The date and price come from the blob, and the ordinal and pixel vertices are
            ' rebuilt from them only when moDP is available; otherwise Initialize rebuilds the
            ' ordinal later.
            moSettings.LoadFromBinary(Value)
            ' The ordinal is recomputed whenever a data provider is set. Any load then
            ' marks the signal as placed.
            If Not moDP Is Nothing Then
                mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                mfY1 = moSettings.fY1
                Call CalcDeviceCoords()
            End If
            mbRealSignal = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' True when the ordinal or width is zero, the signal is not selected, and moDP is
                ' set; a selected signal, or one with no moDP, is never reported empty.
                IsEmpty = ((mfX1 = 0 Or moSettings.fWidth = 0) And Not mbSelected And Not (moDP Is Nothing))
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As COTDPBase)
        Dim sNativeInfo As String = String.Empty
        Try
            ' The picture and moDP are stored even when Nothing, which later makes drawing, hit
            ' testing and mouse handling exit early.
            moDP = oDP
            moPCD = oPicture

            'Allow object to be used without picture Class (planning/designing mode etc.)
            If moDP Is Nothing Then Exit Sub

            ' A signal not yet placed takes on the chart's current period, compression and
            ' exchange, so that when it is placed its date converts in that timeframe.
            If Not mbRealSignal Then
                moSettings.nPeriod = moDP.Periodicity
                moSettings.nCompression = moDP.Compression
                moSettings.sTPExchange = moDP.TradePeriodPC.Exchange
            Else
                'Calculate TBO from date
                If moSettings.dX1 <> Date.FromOADate(0) Then
                    mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    mfY1 = moSettings.fY1
                Else
                    mbRealSignal = False
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    'Remove this object
    Public Overrides Function Delete(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            ' Without a picture or moDP no hit test can be done, so the function returns False.
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function

            Dim nSelect As enuSelect

            'Check if signal was indeed selected
            nSelect = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight, False)
            Delete = (nSelect <> enuSelect.enuSelectNone)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    'Draw this object
    Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim sNativeInfo As String = String.Empty
        Try
            ' Each array holds four points because the first point is repeated at index 3 to close
            ' the triangle.
            Dim dX(3) As Single
            Dim dY(3) As Single
            Dim DrawMode As enuPCDDrawMode
            Dim nNewMode As enuPCDDrawMode
            Dim DrawClip As Boolean
            Dim DrawStyle As enuLineStyle
            Dim lLineColor As Integer
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Sub

            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight

            'Save current values
            DrawMode = moPCD.DrawMode
            DrawClip = moPCD.UseClip
            DrawStyle = moPCD.LineStyle

            'Set default DrawMode Style
            moPCD.DrawScale = 0
            moPCD.LineStyle = enuLineStyle.enuLineStyleSolid
            ' XOR while dragging, so drawing the same shape twice erases it; that is how MouseMove
            ' rubber-bands and how MouseUp removes the last drag image.
            nNewMode = DirectCast(IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen), enuPCDDrawMode)
            moPCD.DrawMode = nNewMode
            moPCD.UseClip = Not moSettings.bNoClip
            moPCD.LineWidth = 1

            'Calc dev coords
            If Not mbMouseIn Then Call CalcDeviceCoords()

            'Draw cute inverted triangle (twice line for black & white)
            dX(0) = mfDevX1
            ' The outline is pushed one pixel outward: corners move left and right, and the Y
            ' offsets follow SigSign so the apex moves away from the base and the base away from
            ' the apex.
            dX(1) = mfDevX2 - 1
            dX(2) = mfDevX3 + 1
            dX(3) = dX(0)
            If SigSign(moSettings.nSignal) > 0 Then
                dY(0) = mfDevY1 - 1
                dY(1) = mfDevY2 + 1
                dY(2) = mfDevY3 + 1
                dY(3) = dY(0)
            Else
                dY(0) = mfDevY1 + 1
                dY(1) = mfDevY2 - 1
                dY(2) = mfDevY3 - 1
                dY(3) = dY(0)
            End If
            ' Plain long and short signals get a white outer outline; reinforcing signals use
            ' their line color for it.
            If moSettings.nSignal = enuSignals.enuSignalsLong Or moSettings.nSignal = enuSignals.enuSignalsShort Then
                lLineColor = &HFFFFFF
            Else
                lLineColor = ColorTranslator.ToOle(GetLineColor(moSettings.nSignal))
            End If
            moPCD.PolyLine(dX, dY, 4, lLineColor)

            'Draw real triangle
            dX(0) = mfDevX1
            dX(1) = mfDevX2
            dX(2) = mfDevX3
            dX(3) = dX(0)
            dY(0) = mfDevY1
            dY(1) = mfDevY2
            dY(2) = mfDevY3
            dY(3) = dY(0)
            ' The real triangle is filled over the offset outline, leaving a one-pixel contrasting
            ' border around it.
            moPCD.Polygon(dX, dY, 4, ColorTranslator.ToOle(GetLineColor(moSettings.nSignal)), ColorTranslator.ToOle(GetFillColor(moSettings.nSignal)))

            'Draw the selection if any
            If mbSelected Then Call DrawSelection()

            'Reset reporting values
            moPCD.DrawScale = 0
            moPCD.DrawMode = DrawMode
            moPCD.UseClip = DrawClip
            moPCD.LineStyle = DrawStyle
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim nSelect As enuSelect

            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight

            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function

            'Clear existing state first
            If mbMouseIn Then
                ' A drag still flagged as active is ended first, which erases its XOR image and
                ' may raise GraphChange before the new press is handled.
                Call MouseUp(nButton, nShift, fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
                mbMouseIn = False
            End If

            'Check if signal was indeed selected
            nSelect = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight, True)
            If CInt(nButton) And CInt(enuMouseButtons.enuLeftButton) Then
                'Store current geometry
                mfX1Orig = mfX1
                mfY1Orig = mfY1
                mfWidthOrig = moSettings.fWidth

                'Setup current geometry
                mnSelect = nSelect
                mbMouseIn = (mnSelect <> enuSelect.enuSelectNone)
                mfX = moPCD.XDevToUser(fX, mlScale)
                mfY = moPCD.YDevToUser(fY, mlScale)

                'If not yet realized signal, do so now
                If Not mbRealSignal Then
                    ' The first left click on an unplaced signal places its apex at the click
                    ' point.
                    mbRealSignal = True
                    mfX1 = mfX
                    mfY1 = mfY
                    'Set base at 6 pixels
                    If moPCD.XUserToDev(1, mlScale) - moPCD.XUserToDev(0, mlScale) < 6 Then
                        moSettings.fWidth = moPCD.XDevToUser(6, mlScale) - moPCD.XDevToUser(0, mlScale)
                    Else
                        moSettings.fWidth = 1
                    End If
                End If

                'Calculate object geometry in display coords
                Call CalcDeviceCoords()
            End If
            MouseDown = (nSelect <> enuSelect.enuSelectNone)

            'If the signal is (partially) selected, set Selected property
            Me.Selected = (nSelect <> enuSelect.enuSelectNone)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim fNewX As Single
        Dim fNewY As Single
        Dim sNativeInfo As String = String.Empty
        Try
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function

            'If not capturing mouse move quit
            If Not mbMouseIn Then Exit Function

            MouseMove = True

            'Convert coordinates to user space
            moPCD.PointDevToUser(fX, fY, fNewX, fNewY, moPCD.PriceMagnet, mlScale)

            Dim fSigHeight As Single
            Dim fBase As Single
            Select Case mnSelect
                Case enuSelect.enuSelectPoint1 ' User clicked top point
                    'Restrict to non-overlapping boxes
                    If SigSign(moSettings.nSignal) < 0 Then
                        ' Keeps the apex at least 6 pixels past the base on its own side; for a
                        ' short signal that means below the base, for a long one above it.
                        If fY < mfDevY2 + 6 Then
                            fY = mfDevY2 + 6
                        End If
                    Else
                        If fY > mfDevY2 - 6 Then
                            fY = mfDevY2 - 6
                            moPCD.PointDevToUser(fX, fY, fNewX, fNewY, moPCD.PriceMagnet, mlScale)
                        End If
                    End If

                    'calculate new signal geometry (stick to proportions!)
                    fSigHeight = System.Math.Abs(mfDevY2 - fY)
                    ' The apex drag keeps the proportions: a 24-pixel height gives a base of 20,
                    ' so the corners land 10 pixels either side of an unchanged apex X, with a
                    ' minimum base of 6.
                    fBase = fSigHeight / SIG_RATIO
                    If fBase < 6 Then fBase = 6
                    mfDevY1 = fY
                    mfDevX2 = mfDevX1 - fBase / 2
                    mfDevX3 = mfDevX1 + fBase / 2

                    'Store pos
                    mfY1 = fNewY

                    'Convert device coords to user coords
                    Call CalcUserCoords()

                Case enuSelect.enuSelectPoint2 ' Left corner
                    'Restrict to non-overlapping boxes
                    If fX > mfDevX1 - 3 Then
                        fX = mfDevX1 - 3
                        moPCD.PointDevToUser(fX, fY, fNewX, fNewY, moPCD.PriceMagnet, mlScale)
                    End If

                    'calculate new signal geometry
                    fBase = System.Math.Abs(mfDevX3 - fX)

                    'The length of the shaft is ALWAYS the base of a proportional triangle (SIG_RATIO^2)
                    fSigHeight = fBase * SIG_RATIO

                    'Restrict size
                    If fBase < 6 Then fBase = 6
                    mfDevX2 = fX
                    mfDevX1 = mfDevX2 + fBase / 2
                    ' The apex is moved along Y relative to the left corner, by the opposite of
                    ' SigSign, so long signals keep their apex above the base.
                    mfDevY1 = mfDevY2 - SigSign(moSettings.nSignal) * fSigHeight

                    'Convert device coords to user coords
                    Call CalcUserCoords()

                Case enuSelect.enuSelectPoint3 ' Right corner
                    'Restrict to non-overlapping boxes
                    If fX < mfDevX1 + 3 Then
                        fX = mfDevX1 + 3
                        moPCD.PointDevToUser(fX, fY, fNewX, fNewY, moPCD.PriceMagnet, mlScale)
                    End If

                    'calculate new signal geometry
                    fBase = System.Math.Abs(fX - mfDevX2)

                    'The length of the shaft is ALWAYS the base of a proportional triangle (SIG_RATIO^2)
                    fSigHeight = fBase * SIG_RATIO

                    'Restrict size
                    If fBase < 6 Then fBase = 6
                    mfDevX3 = fX
                    mfDevX1 = mfDevX3 - fBase / 2
                    mfDevY1 = mfDevY3 - SigSign(moSettings.nSignal) * fSigHeight

                    'Convert device coords to user coords
                    Call CalcUserCoords()

                Case enuSelect.enuSelectAll
                    'Move all points (normal draw object move)
                    mfX1 = mfX1 + (fNewX - mfX)
                    mfY1 = mfY1 + (fNewY - mfY)

                    'Re-calc device coordinates
                    Call CalcDeviceCoords()
            End Select

            'Store Mouse move position
            mfX = fNewX
            mfY = fNewY
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function
            If Not mbMouseIn Then Exit Function

            'Draw current version out
            Call Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)
            mbMouseIn = False

            'Round geometry
            mfX1 = System.Math.Round(mfX1)
            moSettings.fWidth = System.Math.Round(moSettings.fWidth)

            'Re-draw original version
            Call Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)

            'Reset select state
            mnSelect = enuSelect.enuSelectNone

            'Check whether the geometry was changed and generate a GraphChange event only if geometry was indeed changed
            If mfX1Orig <> mfX1 Or mfY1Orig <> mfY1 Or mfWidthOrig <> moSettings.fWidth Then
                ' Notifies the picture only when the ordinal, price or width differ from the
                ' MouseDown snapshot, so a click without movement raises nothing.
                moPCD.GraphChange(Me)
            End If
            MouseUp = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Function IsOutdated(ByVal oDP As COTDPBase, ByVal dMinX As Date, ByVal dMaxX As Date, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim fX As Single

            With moSettings
                ' The stored date is checked before anything else; a date outside the dMinX to
                ' dMaxX range marks the signal outdated.
                If .dX1 < dMinX Or .dX1 > dMaxX Then
                    IsOutdated = True
                    Exit Function
                End If

                ' A compression of zero or less counts as outdated and is rejected before it
                ' reaches the date conversion.
                If .nCompression <= 0 Then
                    IsOutdated = True
                    Exit Function
                End If

                ' The conversion uses the signal's own period and compression, not the chart's, so
                ' the ordinal matches the timeframe the signal was placed on.
                fX = oDP.ConvertDateToTBO(.dX1, .nPeriod, .nCompression)

                ' The signal is kept only if its ordinal lies within fX1 to fX2 and its price
                ' within fY1 to fY2, bounds included.
                If fX < fX1 Or fX > fX2 Or .fY1 < fY1 Or .fY1 > fY2 Then
                    IsOutdated = True
                    Exit Function
                End If
            End With
            IsOutdated = False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

#End Region

#Region "Local procedures (drawing)"

    ''' <summary>
    ''' Draws a small marker 3 pixels either side of each vertex in a highlight color derived from
    ''' the background; it uses XOR during a drag so the marker moves with the shape.
    ''' </summary>
    Private Sub DrawSelection()
        Dim lColor As Integer
        Dim nOldMode As enuPCDDrawMode
        Dim nOldStyle As Short
        Dim nOldWidth As Short
        nOldMode = moPCD.DrawMode
        nOldStyle = moPCD.LineStyle
        nOldWidth = moPCD.LineWidth
        ' Draw mode, line style and line width are saved beforehand and restored after the markers
        ' are drawn.
        moPCD.DrawMode = IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen)
        moPCD.LineStyle = enuLineStyle.enuLineStyleSolid
        moPCD.LineWidth = 1
        lColor = HighLightColor(moPCD.BackColor)
        moPCD.ForeColor = lColor
        moPCD.DrawScale = 0
        moPCD.Line((22), mfDevX1 - 3, mfDevY1 - 3, mfDevX1 + 3, mfDevY1 + 3, lColor)
        moPCD.Line((22), mfDevX2 - 3, mfDevY2 - 3, mfDevX2 + 3, mfDevY2 + 3, lColor)
        moPCD.Line((22), mfDevX3 - 3, mfDevY3 - 3, mfDevX3 + 3, mfDevY3 + 3, lColor)
        moPCD.LineStyle = nOldStyle
        moPCD.LineWidth = nOldWidth
        moPCD.DrawMode = nOldMode
    End Sub

    ''' <summary>
    ''' Returns which part of the signal lies under a pixel point; an unplaced signal matches
    ''' anywhere, so the first click always lands on it.
    ''' </summary>
    Private Function DoSelection(ByVal x As Single, ByVal y As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal bBoxes As Boolean) As enuSelect
        'If signal is inactive, then it is selected anywhere
        Dim nSelect As enuSelect
        nSelect = enuSelect.enuSelectNone
        If Not mbRealSignal Then
            nSelect = enuSelect.enuSelectAll
        Else

            'Get coordinates
            Call CalcDeviceCoords()

            'Check whether any of the points are selected
            If bBoxes And System.Math.Abs(x - mfDevX1) <= 3 And System.Math.Abs(y - mfDevY1) <= 3 Then
                nSelect = enuSelect.enuSelectPoint1
            ElseIf bBoxes And System.Math.Abs(x - mfDevX2) <= 3 And System.Math.Abs(y - mfDevY2) <= 3 Then
                nSelect = enuSelect.enuSelectPoint2
            ElseIf bBoxes And System.Math.Abs(x - mfDevX3) <= 3 And System.Math.Abs(y - mfDevY3) <= 3 Then
                nSelect = enuSelect.enuSelectPoint3
            ElseIf PointOnSegment(x, y, mfDevX1, mfDevY1, mfDevX2, mfDevY2, 4) Or PointOnSegment(x, y, mfDevX2, mfDevY2, mfDevX3, mfDevY3, 4) Or PointOnSegment(x, y, mfDevX3, mfDevY3, mfDevX1, mfDevY1, 4) Or PointInsideTriangle(x, y, mfDevX1, mfDevY1, mfDevX2, mfDevY2, mfDevX3, mfDevY3) Then
                nSelect = enuSelect.enuSelectAll
            End If
        End If
        Return nSelect
    End Function

    Private Function GetFillColor(ByVal nSignal As enuSignals) As Color
        Select Case nSignal
            Case enuSignals.enuSignalsLong
                ' Long signals always use the fixed green from RGB(0, 192, 0); short ones take the
                ' palette color; reinforcing signals are white inside, so only their outline
                ' shows.
                GetFillColor = ColorTranslator.FromOle(RGB(0, 192, 0))
            Case enuSignals.enuSignalsShort
                GetFillColor = ColorTranslator.FromOle(moPCD.Palette(enuPCDPalette.enuPalSigShort))
            Case enuSignals.enuSignalsReinforcingLong, enuSignals.enuSignalsReinforcingShort
                GetFillColor = Color.White
        End Select
    End Function

    Private Function GetLineColor(ByVal nSignal As enuSignals) As Color
        Dim col As Integer
        Dim colTmp As Integer
        Select Case nSignal
            Case enuSignals.enuSignalsReinforcingLong
                ' Reinforcing signals take their outline color from the palette, which matches the
                ' fill color of a plain signal of the same direction.
                GetLineColor = ColorTranslator.FromOle(moPCD.Palette(enuPCDPalette.enuPalSigLong))
            Case enuSignals.enuSignalsReinforcingShort
                GetLineColor = ColorTranslator.FromOle(moPCD.Palette(enuPCDPalette.enuPalSigShort))
            Case enuSignals.enuSignalsLong, enuSignals.enuSignalsShort
                'Invert graph background
                colTmp = moPCD.Palette(enuPCDPalette.enuPalBackGround) And &HFF000000
                col = (moPCD.Palette(enuPCDPalette.enuPalBackGround) And &HFFFFFF)
                col = ((Not col) And &HFFFFFF) Or colTmp
                GetLineColor = ColorTranslator.FromOle(col)
        End Select
    End Function

#End Region

#Region "Local Procedures"

    ''' <summary>
    ''' Rebuilds the three pixel vertices from the ordinal, price and width, and leaves them as they
    ''' are when any of the three is zero.
    ''' </summary>
    Private Sub CalcDeviceCoords()
        Dim fHeight As Single
        Dim fWidth As Single

        'Check if we got an object to work with
        If moSettings.fWidth = 0 Or mfX1 = 0 Or mfY1 = 0 Then Exit Sub

        'Get base coordinates
        mfDevX1 = moPCD.XUserToDev(mfX1, mlScale)
        mfDevY1 = moPCD.YUserToDev(mfY1, mlScale)

        'Calc real shaft of Sig length
        fHeight = moPCD.XUserToDev(moSettings.fWidth, mlScale) - moPCD.XUserToDev(0, mlScale)

        'The length of the shaft is ALWAYS the base of a proportional triangle (SIG_RATIO^2)
        fWidth = fHeight * SIG_RATIO

        'base is vertical of height (first point is fixed)
        mfDevX2 = mfDevX1 - fHeight / 2
        mfDevX3 = mfDevX1 + fHeight / 2
        mfDevY2 = mfDevY1 + SigSign(moSettings.nSignal) * fWidth
        mfDevY3 = mfDevY2
    End Sub

    Private Sub CalcUserCoords()
        ' A zero device apex is taken as not yet computed, and user coordinates are left
        ' unchanged.
        If mfDevX1 = 0 Or mfDevY1 = 0 Then Exit Sub
        mfX1 = moPCD.XDevToUser(mfDevX1, mlScale)
        mfY1 = moPCD.YDevToUser(mfDevY1, mlScale)
        ' The width is the absolute user-space distance between the two base corners, so it stays
        ' positive even if the corners cross.
        moSettings.fWidth = System.Math.Abs(moPCD.XDevToUser(mfDevX3, mlScale) - moPCD.XDevToUser(mfDevX2, mlScale))
    End Sub

    Private Function SigSign(ByVal nSignal As enuSignals) As Single
        ' Returns +1 for long and reinforcing long signals and -1 for every other value, so
        ' unknown signal values are drawn like short signals.
        SigSign = CSng(IIf(nSignal = enuSignals.enuSignalsLong Or nSignal = enuSignals.enuSignalsReinforcingLong, 1, -1))
    End Function

#End Region

    Public Sub New()
        MyBase.New()
        ' The settings object is created here so that property access, serialization and IsEmpty
        ' work before SetSettings or Initialize is called.
        moSettings = New CDrawSettingsSignal()
    End Sub

End Class
