' Draws and edits a vertical chart line with one anchor, a bar offset in mfX1 and a price in mfY1,
' on the picture and data provider given to Initialize. The line stays unplaced until the first
' left-button MouseDown drops the anchor at the pointer. After that, MouseDown hit-tests through
' DoSelection, MouseMove drags the anchor or the whole line while mbMouseIn is set, and MouseUp
' redraws, rounds the offset and reports a real move through GraphChange. State persists in
' moSettings: GetSettings turns the anchor into dates before serializing, and SetSettings or
' Initialize turn stored dates back once a data provider exists.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The attribute exposes the class to COM with a class id and an interface id, so changing either
''' GUID breaks any client bound to them.
''' </summary>
<ComClass("BDB49778-3243-4DB2-845C-62F3E5E20057", "EEC574D5-815F-4578-88F5-8DD212291C60")> Public Class CDrawVLine
    Inherits CGraphBase

    ''' <summary>
    ''' Which part of the line a hit test found. With Point1, MouseMove sets the anchor to the
    ''' pointer; with All, it shifts the anchor by the pointer's movement.
    ''' </summary>
    Private Enum enuSelect
        enuSelectNone = 0
        enuSelectPoint1 = 1
        enuSelectAll = 2
    End Enum

    ''' <summary>
    ''' Drawing surface from Initialize. All drawing, device/user coordinate conversion and
    ''' GraphChange notification go through it, and most public methods exit early while it is
    ''' Nothing.
    ''' </summary>
    Private moPCD As IOTPicture

    ''' <summary>
    ''' Hit part latched by a left-button MouseDown, read by MouseMove and reset to None in MouseUp.
    ''' </summary>
    Private mnSelect As enuSelect

    ''' <summary>
    ''' Changed only through the Selected property, whose setter redraws the selection marker when
    ''' the value flips.
    ''' </summary>
    Private mbSelected As Boolean
    ''' <summary>
    ''' False until the line is placed by a first left click or loaded as placed; while False,
    ''' DoSelection reports Point1 wherever the pointer is.
    ''' </summary>
    Private mbRealLine As Boolean
    ''' <summary>
    ''' True during a drag. It gates MouseMove and MouseUp and switches Draw and DrawSelection to
    ''' the XOR pen.
    ''' </summary>
    Private mbMouseIn As Boolean
    ''' <summary>
    ''' Created in New, so it is never Nothing for the other methods; holds appearance, timeframe,
    ''' tag and the stored anchor dates and prices.
    ''' </summary>
    Private moSettings As CDrawSettingsVLine

    ''' <summary>
    ''' Anchor in user units; MouseUp rounds X to a whole bar offset, Y is left as is.
    ''' </summary>
    Private mfX1 As Single
    Private mfY1 As Single

    ''' <summary>
    ''' Anchor as it was at MouseDown, compared in MouseUp to decide whether GraphChange must be
    ''' raised.
    ''' </summary>
    Private mfX1Orig As Single
    Private mfY1Orig As Single

    ''' <summary>
    ''' Pointer position from the previous MouseDown or MouseMove, in user units, used as the base
    ''' for the next drag delta.
    ''' </summary>
    Private mfX As Single
    Private mfY As Single

    ''' <summary>
    ''' Geometry from the last Draw or MouseDown, reused by MouseUp so its two redraws cover the
    ''' same area.
    ''' </summary>
    Private mfOri_X As Single
    Private mfOri_Y As Single
    Private mfWidth As Single
    Private mfHeight As Single

    ''' <summary>
    ''' Exits without drawing when the picture or provider is missing or the provider has no
    ''' records. Otherwise it stores the geometry, draws the selection marker first, then draws the
    ''' line in user units from y=0 to the user value of device y 10 at x=mfX1.
    ''' </summary>
    Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim sCallStack As String = String.Empty

        Try
            If moPCD Is Nothing Or moDP Is Nothing Then
                Exit Sub
            ElseIf moDP.NumRec = 0 Then
                Exit Sub
            End If

            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight

            If mbSelected Then
                DrawSelection()
            End If

            Dim nOldDrawMode As enuPCDDrawMode
            Dim nLineStyle As enuLineStyle
            Dim fY As Single

            ' The surface's draw mode is saved here and restored at the end, so the XOR mode used
            ' during a drag is not left on the picture.
            nOldDrawMode = moPCD.DrawMode
            nLineStyle = moSettings.lLineStyle

            ' XOR drawing the same line twice erases it. MouseUp depends on this: its first Draw,
            ' with mbMouseIn still True, uses XOR, and its second, after mbMouseIn is cleared,
            ' uses the copy pen at the rounded position.
            moPCD.DrawMode = IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen)
            moPCD.DrawScale = mlScale
            moPCD.ForeColor = moSettings.lColor
            moPCD.LineStyle = CType(nLineStyle, ZenveLor.enuLineStyle)
            moPCD.LineWidth = moSettings.lLineWidth
            fY = moPCD.YDevToUser(10, mlScale)
            moPCD.Line(0, mfX1, 0, mfX1, fY, moSettings.lColor)

            ' DrawScale goes back to 0, the device-unit scale that DrawSelection also uses.
            moPCD.DrawScale = 0
            moPCD.DrawMode = nOldDrawMode
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Maps ids from the trendline and graph property enums to settings fields or the anchor. Both
    ''' Date ids and both Price ids read the single anchor. Dates come from ConvertTBOToDate with
    ''' the stored timeframe, or Now when no provider exists. Alert is always False and unknown ids
    ''' return 0.
    ''' </summary>
    Public Overrides Function GetProperties(ByVal nPropId As Short) As Object
        Dim sCallStack As String = String.Empty

        Try
            Select Case nPropId
                Case enuTrendlineProp.enuLinePropStyle
                    GetProperties = moSettings.lLineStyle

                Case enuTrendlineProp.enuLinePropWidth
                    GetProperties = moSettings.lLineWidth

                Case enuTrendlineProp.enuLinePropColor
                    GetProperties = moSettings.lColor

                Case enuTrendlineProp.enuLinePropDate1
                    If Not moDP Is Nothing Then
                        GetProperties = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    Else
                        GetProperties = Now
                    End If

                Case enuTrendlineProp.enuLinePropDate2
                    If Not moDP Is Nothing Then
                        GetProperties = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    Else
                        GetProperties = Now
                    End If

                Case enuTrendlineProp.enuLinePropPrice1
                    GetProperties = mfY1

                Case enuTrendlineProp.enuLinePropPrice2
                    GetProperties = mfY1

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

                Case enuTrendlineProp.enuLinePropAlert
                    GetProperties = False

                Case Else
                    GetProperties = 0
            End Select
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when IsEmpty. Anchor dates are refreshed only while the provider's
    ''' periodicity and compression match the stored ones; otherwise the dates saved earlier are
    ''' kept. Prices are copied whenever a provider exists, and both slots of each pair get the same
    ''' anchor value.
    ''' </summary>
    Public Overrides Function GetSettings() As Byte()
        Dim sCallStack As String = String.Empty

        Try
            If IsEmpty Then
                Return Nothing
            End If

            If Not moDP Is Nothing Then
                If moDP.Periodicity = moSettings.nPeriod AndAlso moDP.Compression = moSettings.nCompression Then
                    moSettings.dX1 = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    moSettings.dX2 = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                End If
                moSettings.fY1 = mfY1
                moSettings.fY2 = mfY1
            End If

            ' Stores whether the line was placed, so SetSettings can tell a placed line from
            ' defaults.
            moSettings.nRealLine = mbRealLine
            GetSettings = moSettings.WriteToBinary()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, False)
        End Try
    End Function

    Public Overrides Function GetTag() As Object
        Dim sCallStack As String = String.Empty

        Try
            GetTag = moSettings.lTag
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Binds the picture and provider; with no provider it stops after storing them. An unplaced
    ''' line takes the picture's defaults for its GraphType, or the scale palette color when there
    ''' are none, and adopts the provider's period, compression and exchange. A placed line gets its
    ''' anchor from the stored date. Settings loaded by SetSettings before a provider existed are
    ''' converted here.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As COTDPBase)
        Dim sCallStack As String = String.Empty
        Dim oValue As Object

        Try
            moDP = oDP
            moPCD = oPicture

            If moDP Is Nothing Then
                Exit Sub
            End If

            If Not mbRealLine Then
                If moPCD.GetDefaultSettings(moSettings.GraphType, oValue) Then
                    SetDefaultSettings(CType(oValue, Byte()))
                Else
                    moSettings.lColor = moPCD.Palette(enuPCDPalette.enuPalScale)
                End If
                moSettings.nPeriod = moDP.Periodicity
                moSettings.nCompression = moDP.Compression
                moSettings.sTPExchange = moDP.TradePeriodPC.Exchange
            Else
                ' A zero OLE date marks an unset anchor; if either stored date is unset, the line
                ' is treated as unplaced.
                If moSettings.dX1 <> Date.FromOADate(0) And moSettings.dX2 <> Date.FromOADate(0) Then
                    mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    mfY1 = moSettings.fY1
                Else
                    'Shouldn't happen, but let's handle gracefully
                    mbRealLine = False
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' True only when a provider exists, the line is not selected and the anchor offset is 0 or
    ''' less. For example, a fresh object with mfX1 = 0 and a provider is empty, so GetSettings
    ''' returns Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            Dim sCallStack As String = String.Empty

            Try
                IsEmpty = Not moDP Is Nothing And (mbSelected = False And mfX1 <= 0)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns False whatever the arguments, so this line is never reported outdated.
    ''' </summary>
    Public Overrides Function IsOutdated(ByVal oDP As COTDPBase, ByVal dMinX As Date, ByVal dMaxX As Date, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single) As Boolean
        Dim sCallStack As String = String.Empty

        Try
            IsOutdated = False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Stores the geometry, then ends any unfinished drag through MouseUp before hit-testing. For
    ''' an unplaced line DoSelection returns Point1, so the first left click places the anchor at
    ''' the pointer and starts a drag of that anchor. The return value and Selected both reflect
    ''' whether anything was hit.
    ''' </summary>
    Public Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sCallStack As String = String.Empty

        Try
            Dim nSelect As enuSelect

            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight

            If moPCD Is Nothing Or moDP Is Nothing Then
                Exit Function
            End If

            If mbMouseIn Then
                MouseUp(nButton, nShift, fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
                mbMouseIn = False
            End If

            nSelect = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight)

            ' Bit test on the button mask, so a left press combined with other buttons still
            ' starts a drag.
            If (nButton And ZenveLor.enuMouseButtons.enuLeftButton) <> 0 Then
                ' Originals are captured before the first-click placement below, so placing a new
                ' line compares against its earlier unplaced values and normally raises
                ' GraphChange in MouseUp.
                mfX1Orig = mfX1
                mfY1Orig = mfY1
                mnSelect = nSelect
                mbMouseIn = (mnSelect <> enuSelect.enuSelectNone)
                mfX = moPCD.XDevToUser(fX, mlScale)
                mfY = moPCD.YDevToUser(fY, mlScale)

                If Not mbRealLine Then
                    mbRealLine = True
                    mfX1 = mfX
                    mfY1 = mfY
                End If
            End If

            MouseDown = (nSelect <> enuSelect.enuSelectNone)
            Selected = (nSelect <> enuSelect.enuSelectNone)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Acts only during a drag and returns True then; it moves the anchor but draws nothing. The
    ''' price magnet applies only when dragging the anchor point. Example: with mfX = 100 and the
    ''' pointer now at 103 under enuSelectAll, mfX1 moves from 50 to 53 and mfX becomes 103.
    ''' </summary>
    Public Overrides Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sCallStack As String = String.Empty
        Dim fNewX, fNewY As Single

        Try
            Dim bMagnet As Boolean

            If Not mbMouseIn Or moPCD Is Nothing Or moDP Is Nothing Then
                Exit Function
            End If

            MouseMove = True
            bMagnet = moPCD.PriceMagnet And mnSelect = enuSelect.enuSelectPoint1
            moPCD.PointDevToUser(fX, fY, fNewX, fNewY, bMagnet, mlScale)

            Select Case mnSelect
                Case enuSelect.enuSelectPoint1
                    mfX1 = fNewX
                    mfY1 = fNewY

                Case enuSelect.enuSelectAll
                    mfX1 = mfX1 + (fNewX - mfX)
                    mfY1 = mfY1 + (fNewY - mfY)
            End Select

            mfX = fNewX
            mfY = fNewY
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Finishes a drag: erase by XOR, clear mbMouseIn, round the bar offset, then redraw with the
    ''' copy pen. Math.Round rounds halves to even, so 52.4 and 52.5 both become 52, while 53.5
    ''' becomes 54. GraphChange fires only if X or Y differs from the values saved at MouseDown.
    ''' </summary>
    Public Overrides Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sCallStack As String = String.Empty

        Try
            If Not mbMouseIn Or moPCD Is Nothing Or moDP Is Nothing Then
                Exit Function
            End If

            Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)
            mbMouseIn = False

            'Round to nearest TBO
            mfX1 = Math.Round(mfX1)

            Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)
            mnSelect = enuSelect.enuSelectNone
            If mfX1Orig <> mfX1 Or mfY1Orig <> mfY1 Then
                moPCD.GraphChange(Me)
            End If

            MouseUp = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, False)
        End Try
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sCallStack As String = String.Empty

            Try
                Name = "CDrawVline: "
                If Not moDP Is Nothing Then
                    Name = Name & moDP.Symbol
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The setter redraws the selection marker only when the value actually changes, so repeated
    ''' assignments of the same value draw nothing.
    ''' </summary>
    Public Overrides Property Selected() As Boolean
        Get
            Dim sCallStack As String = String.Empty

            Try
                Selected = mbSelected
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, False)
            End Try

        End Get
        Set(ByVal Value As Boolean)
            Dim bChange As Boolean

            bChange = (mbSelected <> Value)
            mbSelected = Value
            If bChange Then
                DrawSelection()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Mirrors GetProperties, converting Value from Object on assignment. Date1 becomes a bar
    ''' offset only when a provider exists, and Price1 sets the anchor price. Only the
    ''' ShowAcrossAllTimeframes change raises GraphChange here; other changes are left for the
    ''' caller to redraw.
    ''' </summary>
    Public Overrides Sub SetProperties(ByVal nPropId As Short, ByVal Value As Object)
        Dim sCallStack As String = String.Empty
        Dim bRedraw As Boolean

        Try
            Select Case nPropId
                Case enuTrendlineProp.enuLinePropStyle
                    moSettings.lLineStyle = Value

                Case enuTrendlineProp.enuLinePropWidth
                    moSettings.lLineWidth = Value

                Case enuTrendlineProp.enuLinePropColor
                    moSettings.lColor = Value

                Case enuTrendlineProp.enuLinePropDate1
                    If Not moDP Is Nothing Then
                        mfX1 = ConvertDateToTBO(Value, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    End If

                Case enuTrendlineProp.enuLinePropDate2
                    If Not moDP Is Nothing Then
                    End If

                Case enuTrendlineProp.enuLinePropPrice1
                    mfY1 = Value

                Case enuTrendlineProp.enuLinePropPrice2

                Case enuTrendlineProp.enuLinePropTag
                    moSettings.lTag = Value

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
                    moSettings.bShowAcrossTimeframes = Value
                    bRedraw = True
            End Select

            If bRedraw And Not moPCD Is Nothing Then
                moPCD.GraphChange(Me)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Loads serialized settings and the placed flag. The anchor is converted only if a provider is
    ''' already bound and both stored dates are set; otherwise Initialize does the conversion later.
    ''' </summary>
    Public Overrides Sub SetSettings(ByVal oValue() As Byte)
        Dim sCallStack As String = String.Empty

        Try
            moSettings.LoadFromBinary(oValue)
            mbRealLine = moSettings.nRealLine
            If mbRealLine And Not moDP Is Nothing Then
                If moSettings.dX1 <> Date.FromOADate(0) And moSettings.dX2 <> Date.FromOADate(0) Then
                    mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    mfY1 = moSettings.fY1
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, False)
        End Try
    End Sub

    Public Overrides Sub SetTag(ByVal oValue As Object)
        Dim sCallStack As String = String.Empty

        Try
            moSettings.lTag = oValue
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property Type() As enuGraphType
        Get
            Dim sCallStack As String = String.Empty

            Try
                Type = enuGraphType.enuGraphTypeVLine
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reports a hit only and removes nothing. Because bBoxes is False the anchor box is skipped
    ''' and only the line test counts for a placed line, while an unplaced line reports a hit
    ''' anywhere.
    ''' </summary>
    Public Overrides Function Delete(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sCallStack As String = String.Empty

        Try
            If moPCD Is Nothing Or moDP Is Nothing Then
                Exit Function
            End If

            Dim nSelect As enuSelect

            nSelect = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight, False)
            Delete = (nSelect <> enuSelect.enuSelectNone)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Shows the settings form modally for this line and returns its SettingsChanged flag. The
    ''' Finally disposes the form even when the dialog throws.
    ''' </summary>
    Public Overrides Function DoSettings(ByVal oParent As Object) As Boolean
        Dim sCallStack As String = String.Empty

        Try
            Dim oFrm As frmTrendLineSet

            oFrm = New frmTrendLineSet()
            Try
                oFrm.Initialize(Me, moPCD)
                oFrm.Text = TL("Vertical Line Settings")
                oFrm.ShowDialog()
                DoSettings = oFrm.SettingsChanged
            Finally
                oFrm.Dispose()
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Needs moPCD to be set. It draws a marker spanning 3 device units on each side of the anchor:
    ''' an anchor at device (200,150) gives corners (197,147) and (203,153). Line style, width and
    ''' draw mode are restored, and DrawScale is left at 0, which Draw then replaces with mlScale.
    ''' </summary>
    Private Sub DrawSelection()
        Dim nX1, nY1 As Single
        Dim nOldDrawMode As enuPCDDrawMode
        Dim nOldLineStyle As enuLineStyle
        Dim nOldWidth As Short

        nX1 = moPCD.XUserToDev(mfX1, mlScale)
        nY1 = moPCD.YUserToDev(mfY1, mlScale)

        nOldDrawMode = moPCD.DrawMode
        nOldLineStyle = moPCD.LineStyle
        nOldWidth = moPCD.LineWidth

        moPCD.DrawMode = IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen)
        moPCD.LineStyle = enuLineStyle.enuLineStyleSolid
        moPCD.LineWidth = 1
        moPCD.ForeColor = moSettings.lColor

        moPCD.DrawScale = 0
        moPCD.Line(22, nX1 - 3, nY1 - 3, nX1 + 3, nY1 + 3, HighLightColor(moPCD.BackColor))

        moPCD.LineStyle = nOldLineStyle
        moPCD.LineWidth = nOldWidth
        moPCD.DrawMode = nOldDrawMode
    End Sub

    ''' <summary>
    ''' Copies only color, style, width and the across-timeframes flag from the picture's stored
    ''' defaults, so the tag, timeframe and anchor fields in moSettings are unchanged.
    ''' </summary>
    Private Sub SetDefaultSettings(ByRef abySettings() As Byte)
        Dim oTmp As New CDrawSettingsVLine()
        oTmp.LoadFromBinary(abySettings)

        With moSettings
            .lColor = oTmp.lColor
            .lLineStyle = oTmp.lLineStyle
            .lLineWidth = oTmp.lLineWidth
            .bShowAcrossTimeframes = oTmp.bShowAcrossTimeframes
        End With
    End Sub

    ''' <summary>
    ''' An unplaced line always yields Point1. Otherwise the pointer must lie inside the area from
    ''' the origin spanning width by height. Within 3 device units of the anchor on both axes it
    ''' gives Point1 when bBoxes is set: an anchor at (200,150) with the pointer at (202,149)
    ''' qualifies. Failing that, PointOnLine tests a vertical segment at the anchor's device X.
    ''' </summary>
    Private Function DoSelection(ByVal x As Single, ByVal y As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single,
           Optional ByRef bBoxes As Boolean = True) As enuSelect
        Dim fX11, fY11, fX22, fY22, fX1, fY1 As Single

        DoSelection = enuSelect.enuSelectNone
        If Not mbRealLine Then
            DoSelection = enuSelect.enuSelectPoint1
        Else

            fX1 = moPCD.XUserToDev(mfX1, mlScale)
            fY1 = moPCD.YUserToDev(mfY1, mlScale)

            fX11 = fOri_X
            fY11 = fOri_Y
            fX22 = fX11 + fWidth
            fY22 = fY11 + fHeight
            ' Min and Max keep the containment test correct when width or height is negative.
            If x >= Math.Min(fX11, fX22) And x <= Math.Max(fX11, fX22) And (y >= Math.Min(fY11, fY22) And y <= Math.Max(fY11, fY22)) Then
                If bBoxes And Math.Abs(x - fX1) <= 3 And Math.Abs(y - fY1) <= 3 Then
                    DoSelection = enuSelect.enuSelectPoint1
                ElseIf PointOnLine(x, y, fX1, fY1, fX1, 10, 4) Then
                    DoSelection = enuSelect.enuSelectAll
                End If

            End If
        End If

    End Function

    ''' <summary>
    ''' Creates moSettings so every method can use it before Initialize or SetSettings runs.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        moSettings = New CDrawSettingsVLine()
    End Sub

    Protected Overrides Sub Finalize()
        moSettings = Nothing
        moPCD = Nothing
        MyBase.Finalize()
    End Sub

End Class
