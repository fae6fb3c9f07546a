' Draws a chart object made of two parallel segments: a base line between two user-space points
' and a copy of it shifted vertically by a distance. The host attaches a picture and data provider
' through Initialize, restores or saves a binary settings blob through SetSettings and
' GetSettings, in which X positions are stored as dates, and renders through Draw. A drag runs
' MouseDown (hit test and snapshot), then MouseMove (moves one endpoint, the whole pair, or only
' the distance), then MouseUp, which redraws, rounds X and calls GraphChange when anything moved.
' While a drag is active, drawing uses an XOR pen, so drawing the same lines twice erases them.
' The fields hold coordinates in user space, the last pointer position, and the plot rectangle
' from the latest Draw or MouseDown.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex.modGraphUtils

<ComClass("3794C61F-4485-4716-96D7-FF07E41CCE21", "D6BF2177-F3A9-436B-8BEA-B4C802CB9FF6")> Public Class CDrawParallelLines
    Inherits CGraphBase

    ''' <summary>
    ''' Drawing surface that converts between user and device coordinates and receives GraphChange
    ''' notifications; set by Initialize and checked for Nothing before use.
    ''' </summary>
    Private moPCD As IOTPicture
    ''' <summary>
    ''' Part of the object being dragged; set in MouseDown from the hit test and reset to none in
    ''' MouseUp.
    ''' </summary>
    Private mnSelect As enuSelect
    Private mbSelected As Boolean
    ''' <summary>
    ''' False until a first left click places the endpoints or saved settings supply them; while
    ''' False, any hit test reports the second endpoint.
    ''' </summary>
    Private mbRealLine As Boolean
    ''' <summary>
    ''' True between a MouseDown that hit the object and the matching MouseUp; it switches Draw and
    ''' DrawSelection to the XOR pen.
    ''' </summary>
    Private mbMouseIn As Boolean
    ''' <summary>
    ''' Holds appearance, timeframe and the persisted coordinates; WriteToBinary and LoadFromBinary
    ''' move it to and from the settings blob.
    ''' </summary>
    Private moSettings As CDrawSettingsParallelLines

    Private mfX1 As Single
    Private mfX2 As Single
    Private mfY1 As Single
    Private mfY2 As Single
    ''' <summary>
    ''' Vertical offset of the second line in user units; zero means not yet set, and Draw then
    ''' gives it a default.
    ''' </summary>
    Private mfDistance As Single ' Distanza tra le due linee parallele
    Private mfSlope As Single
    ''' <summary>
    ''' Snapshot taken at MouseDown; MouseUp compares the current values against it to decide
    ''' whether to notify the picture.
    ''' </summary>
    Private mfX1Orig As Single
    Private mfX2Orig As Single
    Private mfY1Orig As Single
    Private mfY2Orig As Single
    Private mfDistanceOrig As Single

    ''' <summary>
    ''' Last pointer position in user units; MouseMove adds only the change since this position.
    ''' </summary>
    Private mfX As Single
    Private mfY As Single
    ''' <summary>
    ''' Plot rectangle cached so that MouseUp can redraw without receiving it again.
    ''' </summary>
    Private mfOri_X As Single
    Private mfOri_Y As Single
    Private mfWidth As Single
    Private mfHeight As Single
    
    Public Overrides Sub Draw( _
                ByVal fOri_X As Single, _
                ByVal fOri_Y As Single, _
                ByVal fWidth As Single, _
                ByVal fHeight As Single, _
                ByVal nStartRec As Integer, _
                ByVal nEndRec As Integer _
            )
        ' Filled by FilterNativeException; only exceptions that filter accepts are caught and
        ' logged, all others propagate to the caller.
        Dim sNativeInfo As String = String.Empty
        Try
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Sub
            ' With no records there is no scale to draw against, so nothing is drawn.
            If moDP.NumRec = 0 Then Exit Sub

            'Set Ori_ and Width to be used in other functions
            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight

            ' Handles are drawn before the zero-length check, so a selected line whose points
            ' coincide still shows its boxes.
            If mbSelected Then
                DrawSelection()
            End If
            If mfX1 = mfX2 And mfY1 = mfY2 Then Exit Sub
            mfSlope = (mfY2 - mfY1) / (mfX2 - mfX1)

            ' Salvataggio delle impostazioni attuali
            Dim nDrawMode As enuPCDDrawMode
            Dim nLineStyle As enuLineStyle
            ' The current draw mode is restored at the end; the line style comes from the settings
            ' rather than from the picture.
            nDrawMode = moPCD.DrawMode
            nLineStyle = moSettings.lLineStyle

            ' XOR while dragging, so MouseUp can erase this drawing by repeating it; IIf returns
            ' Object, which Option Strict Off converts.
            moPCD.DrawMode = IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen)
            ' With DrawScale set, Line takes user coordinates; it is put back to 0 afterwards
            ' because DrawSelection works in device units.
            moPCD.DrawScale = Me.mlScale
            moPCD.ForeColor = moSettings.lColor
            moPCD.LineStyle = nLineStyle
            moPCD.LineWidth = CShort(moSettings.lLineWidth)

            ' Se la distanza è 0, imposta la distanza iniziale
            If mfDistance = 0 Then
                ' Taking the difference of two conversions gives a span independent of the
                ' vertical origin; the value stays in mfDistance, so this runs only once and
                ' GetSettings then saves it.
                mfDistance = moPCD.YDevToUser(50, Me.mlScale) - moPCD.YDevToUser(0, Me.mlScale) ' Imposta una distanza iniziale in pixel, poi la converti in User
            End If

            ' Disegna la prima linea
            moPCD.Line(0, mfX1, mfY1, mfX2, mfY2, moSettings.lColor)

            ' Disegna la seconda linea con la distanza specificata
            moPCD.Line(0, mfX1, mfY1 + mfDistance, mfX2, mfY2 + mfDistance, moSettings.lColor)

            ' Ripristino delle impostazioni originali
            moPCD.DrawScale = 0
            moPCD.DrawMode = nDrawMode
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Positive ids are the user-editable values and negative ids are object metadata, mirroring
    ''' SetProperties; id 108 always reads False and unknown ids read 0.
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
                    If Not moDP Is Nothing Then
                        ' X is converted to a date using the timeframe stored in the settings;
                        ' without a data provider the current time is returned instead.
                        GetProperties = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    Else
                        GetProperties = Now
                    End If
                Case 104
                    If Not moDP Is Nothing Then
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
                    GetProperties = False
                Case Else ' Nadda!
                    GetProperties = 0
            End Select
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Overrides Function GetSettings() As Byte()
        Dim sNativeInfo As String = String.Empty
        Try

            ' An empty object yields Nothing, so no settings are saved for it.
            If IsEmpty Then
                GetSettings = Nothing
                Exit Function
            End If

            If Not moDP Is Nothing Then
                ' Dates are rewritten only when the provider's periodicity and compression match
                ' those recorded in the settings; otherwise the dates already held in moSettings
                ' are kept.
                If (moDP.Periodicity = moSettings.nPeriod) Then ' coherent resolution
                    If (moDP.Compression = moSettings.nCompression) Then ' coherent resolution
                        moSettings.dX1 = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                        moSettings.dX2 = ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    End If
                End If
                ' Y values and the distance are saved unconverted whenever a provider is attached.
                moSettings.fY1 = mfY1
                moSettings.fY2 = mfY2
                moSettings.fDistance = mfDistance
            End If
            ' The placed flag is saved so that SetSettings knows whether the coordinates in the
            ' blob mean anything.
            moSettings.nRealLine = mbRealLine
            GetSettings = moSettings.WriteToBinary
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Overrides Function GetTag() As Object
        Dim sNativeInfo As String = String.Empty
        Try
            GetTag = moSettings.lTag
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Overrides Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As COTDPBase)
        Dim sNativeInfo As String = String.Empty
        Try
            ' Both references are stored before the provider check, so the picture is kept even
            ' when no provider is given.
            moDP = oDP
            moPCD = oPicture

            If moDP Is Nothing Then Exit Sub

            ' Recupera dalla Picture (persistente) eventuali settaggi salvati
            ' invece di quelli standard
            If Not mbRealLine Then

                Dim vSettings As Object
                ' GetDefaultSettings fills vSettings when saved defaults exist, and
                ' SetDefaultSettings copies only appearance and the timeframe flag; otherwise the
                ' palette's line colour is used.
                If moPCD.GetDefaultSettings(moSettings.GraphType, vSettings) Then
                    SetDefaultSettings(vSettings)
                Else
                    moSettings.lColor = moPCD.Palette(enuPCDPalette.enuPalGraphLine)
                End If

                ' The provider's current resolution is recorded, and GetSettings later compares
                ' against it before writing dates.
                moSettings.nPeriod = moDP.Periodicity
                moSettings.nCompression = moDP.Compression
                moSettings.sTPExchange = moDP.TradePeriodPC.Exchange
            Else

                ' Date.FromOADate(0) marks an unset date; if either date is unset, the flag is
                ' cleared, so the next left click places the line anew.
                If moSettings.dX1 <> Date.FromOADate(0) And moSettings.dX2 <> Date.FromOADate(0) Then
                    mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    mfY1 = moSettings.fY1
                    mfY2 = moSettings.fY2
                    mfDistance = moSettings.fDistance
                Else
                    mbRealLine = False
                End If

            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' True only with a provider attached and the object unselected, when either X is
                ' zero or negative or both points coincide; for example, mfX1 = 0 makes an
                ' unselected line empty, while a selected line is never empty.
                IsEmpty = Not (moDP Is Nothing) And Not mbSelected And (mfX1 <= 0 Or mfX2 <= 0 Or (mfX1 = mfX2 And mfY1 = mfY2))
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Function IsOutdated(ByVal oDP As COTDPBase, ByVal dMinX As Date, ByVal dMaxX As Date, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            ' this graph is always updated
            IsOutdated = False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Overrides Function MouseDown(ByVal nButton As enuMouseButtons,
                    ByVal nShift As enuKeyMasks,
                    ByVal fX As Single,
                    ByVal fY As Single,
                    ByVal fOri_X As Single,
                    ByVal fOri_Y As Single,
                    ByVal fWidth As Single,
                    ByVal fHeight As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            'Set Ori_ and Width x accessing in other functions
            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight

            If moPCD Is Nothing Or moDP Is Nothing Then
                Exit Function
            End If

            ' se il mouse era premuto fuori dall'immagine ma proveniente
            ' dall'interno del grafico occorre ripristinare le dovute impostazioni
            ' (bug generato dal grafico vuoto)
            If mbMouseIn Then
                ' A drag not closed by MouseUp is finished here first, so its XOR drawing is
                ' erased and any movement is reported.
                MouseUp(nButton, nShift, fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
                mbMouseIn = False
            End If

            ' The hit test runs before the snapshot; on an unplaced line it reports the second
            ' endpoint.
            Dim nSelect As enuSelect = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight)

            If CBool(nButton And enuMouseButtons.enuLeftButton) Then
                ' The snapshot is taken only for the left button, and MouseUp compares against
                ' these values.
                mfX1Orig = mfX1
                mfX2Orig = mfX2
                mfY1Orig = mfY1
                mfY2Orig = mfY2
                mfDistanceOrig = mfDistance
                mnSelect = nSelect
                mbMouseIn = (mnSelect <> enuSelect.enuSelectNone)

                ' The pointer in user units becomes the base from which MouseMove measures deltas.
                mfX = moPCD.XDevToUser(fX, Me.mlScale)
                mfY = moPCD.YDevToUser(fY, Me.mlScale)

                ' The first click puts both endpoints at the pointer; since the hit test reported
                ' the second endpoint, dragging then stretches it away from the first.
                If Not mbRealLine Then
                    mbRealLine = True
                    mfX1 = mfX
                    mfX2 = mfX
                    mfY1 = mfY
                    mfY2 = mfY
                End If
            End If
            ' Returns whether the object was hit; assigning Selected redraws the handles only when
            ' the selection actually changes.
            MouseDown = nSelect <> enuSelect.enuSelectNone
            Selected = (nSelect <> enuSelect.enuSelectNone)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Overrides Function MouseMove(ByVal nButton As enuMouseButtons,
                    ByVal nShift As enuKeyMasks,
                    ByVal fX As Single,
                    ByVal fY As Single,
                    ByVal fOri_X As Single,
                    ByVal fOri_Y As Single,
                    ByVal fWidth As Single,
                    ByVal fHeight As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try

            ' Only a drag begun by a hit in MouseDown moves anything; otherwise False tells the
            ' caller the move was not handled.
            If Not mbMouseIn Then Return False
            If moPCD Is Nothing Or moDP Is Nothing Then
                Exit Function
            End If

            MouseMove = True

            ' recupera la prossima coppia di punti utente
            Dim fX_ As Single
            Dim fY_ As Single

            ' The price magnet applies only to endpoint drags, so moving the whole pair or the
            ' distance keeps the relative offsets exact.
            Dim bPriceMagnet As Boolean = moPCD.PriceMagnet And (mnSelect = enuSelect.enuSelectPoint1 Or mnSelect = enuSelect.enuSelectPoint2)

            moPCD.PointDevToUser(fX, fY, fX_, fY_, bPriceMagnet, Me.mlScale)

            ' sposta il punto interessato o tutta la linea
            Select Case mnSelect
                Case enuSelect.enuSelectPoint1
                    mfX1 = fX_
                    mfY1 = fY_
                Case enuSelect.enuSelectPoint2
                    mfX2 = fX_
                    mfY2 = fY_
                Case enuSelect.enuSelectDistance
                    ' Only vertical motion counts: for example, mfY = 100 and fY_ = 103.5 add 3.5
                    ' to the distance, whatever the X change.
                    mfDistance += fY_ - mfY
                Case enuSelect.enuSelectAll
                    ' Both endpoints move by the same delta and the distance is unchanged, so the
                    ' second line follows the base line.
                    mfX1 += fX_ - mfX
                    mfY1 += fY_ - mfY
                    mfX2 += fX_ - mfX
                    mfY2 += fY_ - mfY
            End Select

            ' Storing the current position makes the next move add only its own increment.
            mfX = fX_
            mfY = fY_

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Overrides Function MouseUp(ByVal nButton As enuMouseButtons,
                    ByVal nShift As enuKeyMasks,
                    ByVal fX As Single,
                    ByVal fY As Single,
                    ByVal fOri_X As Single,
                    ByVal fOri_Y As Single,
                    ByVal fWidth As Single,
                    ByVal fHeight As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try

            If Not mbMouseIn Then Return False
            If moPCD Is Nothing Or moDP Is Nothing Then
                Exit Function
            End If

            ' annulla la linea temporanea
            Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)
            ' With the flag cleared, the second Draw uses the copy pen and paints the final lines.
            mbMouseIn = False

            ' adjust the coordinates
            mfX1 = CSng(Math.Round(mfX1))
            mfX2 = CSng(Math.Round(mfX2))

            ' annulla la linea temporanea
            Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)

            mnSelect = enuSelect.enuSelectNone
            ' The picture is notified only if some value differs from the MouseDown snapshot;
            ' rounding alone can cause this.
            If Not mfX1Orig = mfX1 _
                        Or Not mfX2Orig = mfX2 _
                        Or Not mfY1Orig = mfY1 _
                        Or Not mfY2Orig = mfY2 _
                        Or Not mfDistanceOrig = mfDistance _
                        Then
                moPCD.GraphChange(Me)
            End If

            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' The name is the class label followed by the provider's symbol when one is
                ' attached.
                Name = "CDrawParallelLines: "
                If Not moDP Is Nothing Then
                    Name = Name & moDP.Symbol
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

    Public Overrides Property Selected() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Selected = mbSelected
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal Value As Boolean)
            ' Handles are redrawn only on an actual change, so repeated assignments of the same
            ' value draw nothing.
            Dim bChanged As Boolean = (mbSelected <> Value)
            mbSelected = Value
            If bChanged Then
                DrawSelection()
            End If
        End Set
    End Property

    Public Overrides Sub SetProperties(ByVal nPropId As Short, ByVal Value As Object)
        Dim sNativeInfo As String = String.Empty
        Try

            Dim bChanged As Boolean

            Select Case nPropId
                Case 100
                    moSettings.lLineStyle = CInt(Value)
                Case 101
                    moSettings.lLineWidth = CInt(Value)
                Case 102
                    moSettings.lColor = CInt(Value)
                Case 103
                    If Not moDP Is Nothing Then
                        mfX1 = ConvertDateToTBO(Value, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    End If
                Case 104
                    If Not moDP Is Nothing Then
                        mfX2 = ConvertDateToTBO(Value, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    End If
                Case 105
                    ' Value is assigned through the implicit conversion that Option Strict Off
                    ' allows.
                    mfY1 = Value
                Case 106
                    mfY2 = Value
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
                    ' Only this id sets bChanged and triggers GraphChange; the other ids change
                    ' state without notifying the picture.
                    moSettings.bShowAcrossTimeframes = CBool(Value)
                    bChanged = True
            End Select

            If bChanged And Not moPCD Is Nothing Then moPCD.GraphChange(Me)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Overrides Sub SetSettings(ByVal oValue() As Byte)
        Dim sNativeInfo As String = String.Empty
        Try
            moSettings.LoadFromBinary(oValue)
            ' The flag is restored first; coordinates are rebuilt here only if a provider is
            ' already attached, and otherwise Initialize's placed-line branch rebuilds them.
            mbRealLine = moSettings.nRealLine
            If mbRealLine And Not moDP Is Nothing Then
                ' Unlike Initialize, unset dates here leave the current coordinates and the placed
                ' flag as they are.
                If moSettings.dX1 <> Date.FromOADate(0) And moSettings.dX2 <> Date.FromOADate(0) Then
                    mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    mfY1 = moSettings.fY1
                    mfY2 = moSettings.fY2
                    mfDistance = moSettings.fDistance
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Overrides Sub SetTag(ByVal oValue As Object)
        Dim sNativeInfo As String = String.Empty
        Try
            ' Same field that property id 107 reads and writes.
            moSettings.lTag = CInt(oValue)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Overrides ReadOnly Property Type() As enuGraphType
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Type = enuGraphType.enuGraphTypeParallelLines
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

    Public Overrides Function [Delete](ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function
            ' Hits only the two segments, without endpoint boxes, and reports whether the point
            ' lies on either line; nothing is removed here.
            Delete = (DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight, False) <> enuSelect.enuSelectNone)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Overrides Function DoSettings(ByVal oParent As Object) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            ' Opens the settings dialog modally, returns its SettingsChanged result and disposes
            ' the dialog once it closes.
            Dim oSet As New frmTrendLineSet
            oSet.Initialize(Me, moPCD)
            oSet.Text = TL("Parallel Lines Settings")
            oSet.ShowDialog()
            DoSettings = oSet.SettingsChanged
            oSet.Dispose()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Private Sub DrawSelection()
        ' Handle boxes are drawn in device units, so every coordinate is converted here and
        ' DrawScale is set to 0 below.
        Dim fDX1 As Single = moPCD.XUserToDev(mfX1, Me.mlScale)
        Dim fDY1 As Single = moPCD.YUserToDev(mfY1, Me.mlScale)
        Dim fDX2 As Single = moPCD.XUserToDev(mfX2, Me.mlScale)
        Dim fDY2 As Single = moPCD.YUserToDev(mfY2, Me.mlScale)
        ' The difference of two conversions turns the distance span into device units without the
        ' chart's vertical origin.
        Dim fDDistance As Single = moPCD.YUserToDev(mfDistance, Me.mlScale) - moPCD.YUserToDev(0, Me.mlScale) ' Converte la distanza da utente a device

        ' Salvataggio delle impostazioni attuali
        Dim nDrawMode As enuPCDDrawMode
        Dim nLineStyle As enuLineStyle
        Dim nLineWidth As Short

        nDrawMode = moPCD.DrawMode
        nLineStyle = moPCD.LineStyle
        nLineWidth = moPCD.LineWidth

        ' Impostazione delle proprietà
        moPCD.DrawMode = IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen)
        ' Handles are always drawn solid and one unit wide, whatever the line settings say.
        moPCD.LineStyle = CType(enuLineStyle.enuLineStyleSolid, enuLineStyle)
        moPCD.LineWidth = CShort(1)
        moPCD.ForeColor = moSettings.lColor
        moPCD.DrawScale = 0

        ' Disegno delle linee parallele
        If mnSelect = enuSelect.enuSelectDistance Then
            ' Boxes span ±3 around each endpoint, moved onto the second line while the distance is
            ' being dragged; an endpoint at (200,150) with a device distance of 40 gives a box
            ' from (197,187) to (203,193).
            moPCD.Line(enuLineFlags.B, fDX1 - 3, fDY1 + fDDistance - 3, fDX1 + 3, fDY1 + fDDistance + 3, HighLightColor(moPCD.BackColor))
            moPCD.Line(enuLineFlags.B, fDX2 - 3, fDY2 + fDDistance - 3, fDX2 + 3, fDY2 + fDDistance + 3, HighLightColor(moPCD.BackColor))
        Else
            moPCD.Line(enuLineFlags.B, fDX1 - 3, fDY1 - 3, fDX1 + 3, fDY1 + 3, HighLightColor(moPCD.BackColor))
            moPCD.Line(enuLineFlags.B, fDX2 - 3, fDY2 - 3, fDX2 + 3, fDY2 + 3, HighLightColor(moPCD.BackColor))
        End If

        ' Ripristino delle impostazioni originali
        moPCD.LineStyle = nLineStyle
        moPCD.LineWidth = nLineWidth
        moPCD.DrawMode = nDrawMode

    End Sub

    ''' <summary>
    ''' The blob is parsed into a temporary object and only colour, style, width and the timeframe
    ''' flag are copied; coordinates, resolution and tag are left alone.
    ''' </summary>
    Private Sub SetDefaultSettings(ByRef abySettings() As Byte)
        Dim oSettings As New CDrawSettingsParallelLines
        oSettings.LoadFromBinary(abySettings)
        With moSettings
            .lColor = oSettings.lColor
            .lLineStyle = oSettings.lLineStyle
            .lLineWidth = oSettings.lLineWidth
            .bShowAcrossTimeframes = oSettings.bShowAcrossTimeframes
        End With
    End Sub

    Private Function DoSelection(ByVal x As Single, ByVal y As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, Optional ByRef bBoxes As Boolean = True) As enuSelect
        DoSelection = enuSelect.enuSelectNone

        ' Before the line is placed, every point selects the second endpoint, even outside the
        ' rectangle.
        If Not mbRealLine Then
            DoSelection = enuSelect.enuSelectPoint2
            Exit Function
        End If

        Dim fDX1 As Single, fDX2 As Single, fDY1 As Single, fDY2 As Single, fDDistance As Single
        Dim fLeft As Single, fTop As Single, fRight As Single, fBottom As Single

        fDX1 = moPCD.XUserToDev(mfX1, Me.mlScale)
        fDY1 = moPCD.YUserToDev(mfY1, Me.mlScale)
        fDX2 = moPCD.XUserToDev(mfX2, Me.mlScale)
        fDY2 = moPCD.YUserToDev(mfY2, Me.mlScale)
        fDDistance = moPCD.YUserToDev(mfDistance, Me.mlScale) - moPCD.YUserToDev(0, Me.mlScale)


        ' ricava il rettangolo in coordinate device
        fLeft = fOri_X
        fTop = fOri_Y
        fRight = fOri_X + fWidth
        fBottom = fOri_Y + fHeight

        ' se il punto è interno al rettangolo
        If x >= Math.Min(fLeft, fRight) _
                    And x <= Math.Max(fLeft, fRight) _
                    And y >= Math.Min(fTop, fBottom) _
                    And y <= Math.Max(fTop, fBottom) _
                    Then
            ' Se le selezioni da BOX sono attive
            If bBoxes Then
                ' Tests run in this order: endpoint 1, endpoint 2, the shifted line, then the base
                ' line. Endpoints win within 3 device units on each axis, and the shifted line
                ' wins over the base line when the two lie within the 4-unit tolerance.
                If Math.Abs(x - fDX1) <= 3 And Math.Abs(y - fDY1) <= 3 Then
                    ' se è vicino al punto A
                    DoSelection = enuSelect.enuSelectPoint1
                ElseIf Math.Abs(x - fDX2) <= 3 And Math.Abs(y - fDY2) <= 3 Then
                    ' se è vicino al punto B
                    DoSelection = enuSelect.enuSelectPoint2
                ElseIf PointOnSegment(x, y, fDX1, fDY1 + fDDistance, fDX2, fDY2 + fDDistance, 4) Then
                    ' se si trova sulla seconda linea con la distanza
                    DoSelection = enuSelect.enuSelectDistance
                ElseIf PointOnSegment(x, y, fDX1, fDY1, fDX2, fDY2, 4) Then
                    ' se è vicino al segmento
                    DoSelection = enuSelect.enuSelectAll
                End If
            Else ' Selezione da DBClick
                ' Without boxes, only the two segments are tested, with the same order and
                ' tolerance; points outside the rectangle give none.
                If PointOnSegment(x, y, fDX1, fDY1 + fDDistance, fDX2, fDY2 + fDDistance, 4) Then
                    ' se si trova sulla seconda linea con la distanza
                    DoSelection = enuSelect.enuSelectDistance
                ElseIf PointOnSegment(x, y, fDX1, fDY1, fDX2, fDY2, 4) Then
                    ' se è vicino al segmento
                    DoSelection = enuSelect.enuSelectAll
                End If
            End If
        End If

    End Function

    ' seleziones correnti
    Private Enum enuSelect
        ''' <summary>
        ''' None is zero, which is also the value mnSelect holds before any click.
        ''' </summary>
        enuSelectNone = 0
        enuSelectPoint1 = 1
        enuSelectPoint2 = 2
        enuSelectDistance = 3
        enuSelectAll = 4
    End Enum

    Public Sub New()
        MyBase.New()
        ' Settings are created at construction, so every member can use moSettings before
        ' Initialize or SetSettings runs.
        moSettings = New CDrawSettingsParallelLines()
    End Sub

End Class
