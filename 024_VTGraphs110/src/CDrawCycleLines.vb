' Draws a cycle-lines study: the user places two anchor points, and vertical lines are drawn at
' every record spaced by the record distance between them, both forward and backward across the
' data. Mouse handlers create and drag the anchors. CalculateCycleLines turns the anchor X values
' into record indices and a spacing, which Draw and DoSelection both use. Draw always runs
' CalculateCycleLines, so DoSelection hit-tests against the spacing from the last paint. Settings
' store the anchors as dates so they can be converted back to X values for the current data.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex.modGraphUtils
Imports ZenveLor.modLocalize

''' <summary>
''' Exposed to COM with fixed class and interface GUIDs, so hosts can create and call it through
''' COM.
''' </summary>
<Microsoft.VisualBasic.ComClass("A814F1AB-0B33-445B-8FD3-D073560A1C6D", "2ADE0D41-446F-49C0-A58E-683040B2383B")> _
Public Class CDrawCycleLines
    Inherits CGraphBase

    ''' <summary>
    ''' Says which part of the study a mouse press grabbed: one anchor, the whole study (by hitting
    ''' any cycle line), or nothing.
    ''' </summary>
    Private Enum enuSelect
        enuSelectNone = 0
        enuSelectPoint1 = 1
        enuSelectPoint2 = 2
        enuSelectAll = 3
    End Enum

    ''' <summary>
    ''' Drawing surface supplied by Initialize; every drawing, coordinate conversion and GraphChange
    ''' notification goes through it.
    ''' </summary>
    Private moPCD As IOTPicture
    ''' <summary>
    ''' Part grabbed at the last left-button press; MouseMove uses it to decide what to move, and
    ''' MouseUp resets it to none.
    ''' </summary>
    Private mnSelect As enuSelect

    Private mbSelected As Boolean
    ''' <summary>
    ''' False until the first left click places the study; while False, DoSelection reports Point2
    ''' so that first press-and-drag stretches out the second anchor.
    ''' </summary>
    Private mbRealLine As Boolean
    ''' <summary>
    ''' True while a drag is in progress; it switches drawing to an XOR pen so the same shape drawn
    ''' twice erases itself.
    ''' </summary>
    Private mbMouseIn As Boolean
    Private moSettings As CDrawSettingsCycleLines

    ''' <summary>
    ''' Anchor positions: X values are the TBO user coordinates that ConvertDateToTBO returns, and Y
    ''' values are in user (price) units.
    ''' </summary>
    Private mfX1 As Single
    Private mfX2 As Single
    Private mfY1 As Single
    Private mfY2 As Single

    ''' <summary>
    ''' Snapshot of the anchors taken at MouseDown; MouseUp compares against it to decide whether to
    ''' raise GraphChange.
    ''' </summary>
    Private mfX1Orig As Single
    Private mfX2Orig As Single
    Private mfY1Orig As Single
    Private mfY2Orig As Single

    ''' <summary>
    ''' Last pointer position in user units, used as the reference for the offset while the whole
    ''' study is dragged.
    ''' </summary>
    Private mfX As Single
    Private mfY As Single

    ''' <summary>
    ''' Chart rectangle from the last Draw or MouseDown, kept so MouseUp can redraw without being
    ''' given it.
    ''' </summary>
    Private mfOri_X As Single
    Private mfOri_Y As Single
    Private mfWidth As Single
    Private mfHeight As Single

    ''' <summary>
    ''' Record spacing and the anchor record indices, set by CalculateCycleLines; they hold whole
    ''' record numbers even though they are Single.
    ''' </summary>
    Private mfDistance As Single
    Private mfRec1 As Single
    Private mfRec2 As Single


    ''' <summary>
    ''' Uses the same pen for painting and erasing: while mbMouseIn is set it draws with XOR, so a
    ''' second identical call removes the image. Pen settings are restored before both normal exits.
    ''' </summary>
    Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim sNativeStack As String = String.Empty

        Dim ePCDOrigDrawMode As enuPCDDrawMode
        Dim nNewLineStyle As enuLineStyle

        Dim fX_ As Single
        Dim fLineX As Single
        Dim fY As Single
        Dim fX As Single
        Dim nRec As Integer

        Try
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub

            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight

            ' Selection handles are drawn before the zero-length test, so a study whose two
            ' anchors coincide still shows its handles.
            If mbSelected Then DrawSelection()

            If mfX1 = mfX2 And mfY1 = mfY2 Then Exit Sub

            ePCDOrigDrawMode = moPCD.DrawMode

            nNewLineStyle = moSettings.lLineStyle

            moPCD.DrawMode = IIf(mbMouseIn = True, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen)
            moPCD.DrawScale = mlScale
            moPCD.ForeColor = moSettings.lColor
            moPCD.LineStyle = nNewLineStyle
            moPCD.LineWidth = moSettings.lLineWidth

            ' Must run before the loops, because it sets mfRec1, mfRec2 and mfDistance;
            ' DoSelection later relies on the values left here.
            CalculateCycleLines()

            ' Equal anchor records give a spacing of 0, and a Step of 0 would never end the loops,
            ' so the method returns after restoring the pen.
            If mfDistance = 0 Then
                moPCD.DrawScale = 0
                moPCD.DrawMode = ePCDOrigDrawMode
                Exit Sub
            End If

            ' Each cycle line runs vertically from user Y 0 to the user Y that corresponds to
            ' device Y 10.
            fY = moPCD.YDevToUser(10, Me.mlScale)

            'draw to right of studied bar
            For nRec = mfRec2 To moDP.NumRec - 1 Step mfDistance
                ' Records mfRec2, mfRec2+d, mfRec2+2d and so on lie on the same lattice as mfRec1,
                ' because the two differ by exactly d. For example, rec1=10 and rec2=25 give d=15
                ' and lines at 25, 40 and so on up to the last record.
                fLineX = ConvertDateToTBO(moDP.Date(nRec), moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)

                Me.moPCD.Line(0, fLineX, 0, fLineX, fY, Me.moSettings.lColor)
            Next

            ' After the loop, nRec is the first step past the last record. One extra line is
            ' projected one cycle into the future: in the example with NumRec=50, lines fall at 25
            ' and 40, and then nRec=55.
            If nRec > moDP.NumRec - 1 Then

                ' Device X of the last drawn record (nRec minus one spacing, record 40 in the
                ' example).
                fX = Me.moPCD.XUserToDev( _
                ConvertDateToTBO( _
                moDP.Date(nRec - (mfDistance * 1)), _
                moDP, _
                moSettings.bShowAcrossTimeframes, moSettings.nPeriod, _
                moSettings.nCompression), _
                Me.mlScale)


                ' Device width of mfDistance user X units, found as the difference of two
                ' conversions so that the origin offset cancels out.
                fX_ = (Me.moPCD.XUserToDev(Me.mfDistance, Me.mlScale) - Me.moPCD.XUserToDev(0, Me.mlScale))
                ' Adds that width to the last line and converts back to user X, which places a
                ' line where no record exists yet.
                fLineX = Me.moPCD.XDevToUser(fX + fX_, Me.mlScale)

                moPCD.Line(0, fLineX, 0, fLineX, fY, moSettings.lColor)

            End If

            'draw to left
            fLineX = mfX1

            ' Walks backward from the first anchor by the same spacing; with rec1=10 and d=15 only
            ' record 10 is drawn, because the next step, -5, is below 0.
            For nRec = mfRec1 To 0 Step -mfDistance
                fLineX = ConvertDateToTBO(moDP.Date(nRec), moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)

                Me.moPCD.Line(0, fLineX, 0, fLineX, fY, Me.moSettings.lColor)
            Next

            moPCD.DrawScale = 0
            moPCD.DrawMode = ePCDOrigDrawMode

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the study's property by id. Anchor dates come from converting the stored X values
    ''' back through the current data, or from Now() when no data is attached. Alert always reads
    ''' False, and unknown ids read 0.
    ''' </summary>
    Public Overrides Function GetProperties(ByVal nPropId As Short) As Object
        Dim sNativeStack As String = String.Empty

        Try
            Select Case nPropId
                Case enuTrendlineProp.enuLinePropStyle : GetProperties = moSettings.lLineStyle
                Case enuTrendlineProp.enuLinePropWidth : GetProperties = moSettings.lLineWidth
                Case enuTrendlineProp.enuLinePropColor : GetProperties = moSettings.lColor

                    'Line Start
                Case enuTrendlineProp.enuLinePropDate1
                    If moDP Is Nothing Then
                        GetProperties = Now()
                    Else
                        GetProperties = _
                        ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, _
                        moSettings.nPeriod, moSettings.nCompression)
                    End If

                    'Line End
                Case enuTrendlineProp.enuLinePropDate2
                    If moDP Is Nothing Then
                        GetProperties = Now()
                    Else
                        GetProperties = _
                        ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, _
                        moSettings.nPeriod, moSettings.nCompression)
                    End If

                Case enuTrendlineProp.enuLinePropPrice1 : GetProperties = mfY1
                Case enuTrendlineProp.enuLinePropPrice2 : GetProperties = mfY2

                Case enuTrendlineProp.enuLinePropTag : GetProperties = moSettings.lTag
                Case enuGraphProp.enuGraphType : GetProperties = moSettings.GraphType

                Case enuGraphProp.enuGraphPropChartZone : GetProperties = moSettings.nChartZone
                Case enuGraphProp.enuGraphPropDataPeriod : GetProperties = moSettings.nPeriod
                Case enuGraphProp.enuGraphPropDataCompression : GetProperties = moSettings.nCompression
                Case enuGraphProp.enuGraphTPExchange : GetProperties = moSettings.sTPExchange
                Case enuGraphProp.enuGraphPropShowAcrossAllTimeframes : GetProperties = moSettings.bShowAcrossTimeframes

                Case enuTrendlineProp.enuLinePropAlert : GetProperties = False

                Case Else : GetProperties = 0
            End Select

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Serializes the settings, returning Nothing when IsEmpty. Before writing, it copies the
    ''' current anchors in.
    ''' </summary>
    Public Overrides Function GetSettings() As Byte()
        Dim sNativeStack As String = String.Empty

        Try
            If IsEmpty = True Then
                GetSettings = Nothing
                Exit Function
            End If

            If Me.moDP IsNot Nothing Then
                With moDP
                    ' Anchor dates are refreshed only when the data's periodicity and compression
                    ' match those saved in the settings; otherwise the previously stored dates
                    ' stay as they are.
                    If .Periodicity = moSettings.nPeriod _
                    And .Compression = moSettings.nCompression Then
                        moSettings.dX1 = ConvertTBOToDate( _
                        mfX1, moDP, moSettings.bShowAcrossTimeframes, _
                        moSettings.nPeriod, moSettings.nCompression)
                        moSettings.dX2 = ConvertTBOToDate( _
                        mfX2, moDP, moSettings.bShowAcrossTimeframes, _
                        moSettings.nPeriod, moSettings.nCompression)
                    End If
                End With

                ' Prices are copied whenever data is attached, whatever the timeframe check
                ' decided.
                moSettings.fY1 = mfY1
                moSettings.fY2 = mfY2
            End If

            moSettings.nRealLine = mbRealLine

            GetSettings = moSettings.WriteToBinary

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Public Overrides Function GetTag() As Object
        Dim sNativeStack As String = String.Empty

        Try
            GetTag = moSettings.lTag

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Binds the surface and data. For a study not yet placed, it applies defaults and records the
    ''' data's timeframe and exchange. For a placed one, it rebuilds the anchors from the saved
    ''' dates. SetSettings before Initialize is therefore enough to restore a study.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As COTDPBase)
        Dim sNativeStack As String = String.Empty

        Dim vSetting As Object

        Try
            moDP = oDP
            moPCD = oPicture

            If moDP Is Nothing Then Return

            If mbRealLine = False Then
                ' Defaults come from the picture's stored settings for this graph type when
                ' available; otherwise only the colour is taken from the palette's graph-line
                ' entry.
                If moPCD.GetDefaultSettings(moSettings.GraphType, vSetting) Then
                    SetDefaultSettings(vSetting)
                Else
                    With moSettings
                        .lColor = moPCD.Palette(enuPCDPalette.enuPalGraphLine)
                    End With
                End If

                With moDP
                    moSettings.nPeriod = .Periodicity
                    moSettings.nCompression = .Compression
                End With

                moSettings.sTPExchange = moDP.TradePeriodPC.Exchange
            Else
                'convert date to tbo
                If moSettings.dX1 <> DateTime.FromOADate(0) And moSettings.dX2 <> DateTime.FromOADate(0) Then
                    mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    mfY1 = moSettings.fY1
                    mfY2 = moSettings.fY2
                Else
                    mbRealLine = False
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            Dim sNativeStack As String = String.Empty

            Try
                ' Not applies only to the Is test and And binds tighter than Or, so the study is
                ' empty when data is attached, it is not selected, and either X value is at most 0
                ' or both anchors coincide.
                IsEmpty = Not moDP Is Nothing _
                And mbSelected = False _
                And (mfX1 <= 0 Or mfX2 <= 0 Or mfX1 = mfX2 And mfY1 = mfY2)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Always reports False; the arguments are not examined.
    ''' </summary>
    Public Overrides Function IsOutdated(ByVal oDP As COTDPBase, ByVal dMinX As Date, ByVal dMaxX As Date, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            IsOutdated = False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Finishes any drag still in progress, hit-tests the press, and starts a new drag on a left
    ''' click. The return value and the Selected state reflect the hit for any button.
    ''' </summary>
    Public Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sNativeStack As String = String.Empty

        Dim nSelect As enuSelect

        Try
            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight

            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function

            If mbMouseIn = True Then
                ' Runs the normal release path first, so the XOR drag image is erased and any
                ' change is reported before a new selection begins.
                MouseUp(nButton, nShift, fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
                mbMouseIn = False
            End If

            ' Called while mbRealLine may still be False, which makes the very first press report
            ' Point2.
            nSelect = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight)

            If (nButton And enuMouseButtons.enuLeftButton) Then

                ' Snapshot for MouseUp's change test; it is taken only on the left button, because
                ' only then can a drag follow.
                mfX1Orig = mfX1
                mfX2Orig = mfX2
                mfY1Orig = mfY1
                mfY2Orig = mfY2

                mnSelect = nSelect
                mbMouseIn = (mnSelect <> enuSelect.enuSelectNone)

                mfX = moPCD.XDevToUser(fX, mlScale)
                mfY = moPCD.YDevToUser(fY, mlScale)

                ' First placement puts both anchors on the click point, and the drag that follows
                ' then moves the second anchor (Point2) away from it.
                If mbRealLine = False Then
                    mbRealLine = True
                    mfX1 = mfX
                    mfX2 = mfX
                    mfY1 = mfY
                    mfY2 = mfY
                End If

            End If

            MouseDown = (nSelect <> enuSelect.enuSelectNone)

            ' Going through the Selected property, rather than the field, redraws the handles when
            ' the selection state changes.
            Selected = (nSelect <> enuSelect.enuSelectNone)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Moves the grabbed part during a drag and returns True only while a drag is active.
    ''' </summary>
    Public Overrides Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim fX_ As Single
        Dim fY_ As Single
        Dim bPriceMagnet As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            If mbMouseIn = False Then Exit Function
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function

            MouseMove = True

            ' The price magnet is applied only when a single anchor is dragged, not when the whole
            ' study is moved.
            bPriceMagnet = moPCD.PriceMagnet And _
            (mnSelect = enuSelect.enuSelectPoint1 Or mnSelect = enuSelect.enuSelectPoint2)


            moPCD.PointDevToUser(fX, fY, fX_, fY_, bPriceMagnet, Me.mlScale)

            Select Case mnSelect
                Case enuSelect.enuSelectPoint1 : mfX1 = fX_ : mfY1 = fY_
                Case enuSelect.enuSelectPoint2 : mfX2 = fX_ : mfY2 = fY_
                ' A whole-study drag adds the pointer's offset since the last move to both
                ' anchors; for example, mfX 100 moving to 103 shifts both X values by +3.
                Case enuSelect.enuSelectAll
                    mfX1 = mfX1 + (fX_ - Me.mfX)
                    mfY1 = mfY1 + (fY_ - Me.mfY)
                    mfX2 = mfX2 + (fX_ - Me.mfX)
                    mfY2 = mfY2 + (fY_ - Me.mfY)
            End Select

            ' Keeps the new pointer position as the reference for the next offset.
            Me.mfX = fX_
            Me.mfY = fY_

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Ends a drag. It erases the XOR image, snaps X to whole values, repaints with the normal pen,
    ''' and raises GraphChange if anything moved.
    ''' </summary>
    Public Overrides Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            If mbMouseIn = False Then Exit Function
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function

            ' mbMouseIn is still True here, so this Draw uses the XOR pen and removes the image
            ' drawn during the drag.
            Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)

            mbMouseIn = False

            ' CInt rounds to the nearest integer, with ties going to even, so the anchors settle
            ' on whole TBO positions; Y values are left unrounded.
            mfX1 = CInt(mfX1)
            mfX2 = CInt(mfX2)

            ' Redraws with the copy pen now that mbMouseIn is False.
            Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)

            mnSelect = enuSelect.enuSelectNone

            ' The comparison includes the X rounding, so a small drag that rounds back to the
            ' start raises no change unless Y moved.
            If mfX1Orig <> mfX1 _
            Or mfX2Orig <> mfX2 _
            Or mfY1Orig <> mfY1 _
            Or mfY2Orig <> mfY2 Then
                Me.moPCD.GraphChange(Me)
            End If

            MouseUp = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sNativeStack As String = String.Empty

            Try
                Name = "CDrawCycleLines: "

                If Not moDP Is Nothing Then
                    Name = Name & moDP.Symbol
                End If

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The getter returns the flag. The setter redraws the handles only when the value actually
    ''' changes.
    ''' </summary>
    Public Overrides Property Selected() As Boolean
        Get
            Dim sNativeStack As String = String.Empty

            Try
                Selected = mbSelected

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get

        Set(ByVal Value As Boolean)
            Dim bOutdated As Boolean

            bOutdated = mbSelected <> Value
            mbSelected = Value

            If bOutdated Then DrawSelection()
        End Set
    End Property

    ''' <summary>
    ''' Assigns the property by id using implicit conversion of Value. Dates are converted to X
    ''' values only when data is attached, and are otherwise ignored.
    ''' </summary>
    Public Overrides Sub SetProperties(ByVal nPropId As Short, ByVal Value As Object)
        Dim sNativeStack As String = String.Empty

        Dim bOutdated As Boolean

        Try
            Select Case nPropId
                Case enuTrendlineProp.enuLinePropStyle : moSettings.lLineStyle = Value
                Case enuTrendlineProp.enuLinePropWidth : moSettings.lLineWidth = Value
                Case enuTrendlineProp.enuLinePropColor : moSettings.lColor = Value

                    'Line Start
                Case enuTrendlineProp.enuLinePropDate1
                    If Not moDP Is Nothing Then
                        mfX1 = _
                        ConvertDateToTBO(CDate(Value), moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    End If

                    'Line End
                Case enuTrendlineProp.enuLinePropDate2
                    If Not moDP Is Nothing Then
                        mfX2 = ConvertDateToTBO(CDate(Value), moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    End If

                Case enuTrendlineProp.enuLinePropPrice1 : mfY1 = Value
                Case enuTrendlineProp.enuLinePropPrice2 : mfY2 = Value
                Case enuTrendlineProp.enuLinePropTag : moSettings.lTag = Value

                Case enuGraphProp.enuGraphType : moSettings.GraphType = Value

                Case enuGraphProp.enuGraphPropChartZone : moSettings.nChartZone = Value
                Case enuGraphProp.enuGraphPropDataPeriod : moSettings.nPeriod = Value
                Case enuGraphProp.enuGraphPropDataCompression : moSettings.nCompression = Value
                Case enuGraphProp.enuGraphTPExchange : moSettings.sTPExchange = Value
                ' Only this property marks the study outdated, and so only it raises GraphChange
                ' below.
                Case enuGraphProp.enuGraphPropShowAcrossAllTimeframes : moSettings.bShowAcrossTimeframes = Value : bOutdated = True

            End Select

            If bOutdated And moPCD IsNot Nothing Then moPCD.GraphChange(Me)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the serialized settings. When the study was placed and data is attached, it rebuilds
    ''' the anchors from the stored dates and prices; with no data, Initialize performs the same
    ''' conversion later.
    ''' </summary>
    Public Overrides Sub SetSettings(ByVal oValue() As Byte)
        Dim sNativeStack As String = String.Empty

        Try
            moSettings.LoadFromBinary(oValue)

            mbRealLine = moSettings.nRealLine

            If mbRealLine = True Then
                If Not moDP Is Nothing Then
                    'convert date to tbo
                    If moSettings.dX1 <> DateTime.FromOADate(0) And moSettings.dX2 <> DateTime.FromOADate(0) Then
                        mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                        mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                        mfY1 = moSettings.fY1
                        mfY2 = moSettings.fY2
                    End If
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Public Overrides Sub SetTag(ByVal oValue As Object)
        Dim sNativeStack As String = String.Empty

        Try
            moSettings.lTag = oValue

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property Type() As enuGraphType
        Get
            Dim sNativeStack As String = String.Empty

            Try
                Type = enuGraphType.enuGraphTypeCycleLines

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reports whether the point hits a cycle line. Passing False skips the anchor boxes, so only
    ''' the lines themselves count.
    ''' </summary>
    Public Overrides Function Delete(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sNativeStack As String = String.Empty

        Dim nSelect As enuSelect

        Try
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function

            nSelect = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight, False)
            Delete = (nSelect <> enuSelect.enuSelectNone)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Shows the settings dialog modally with a localized title, disposes it, and returns whether
    ''' it reported changes.
    ''' </summary>
    Public Overrides Function DoSettings(ByVal oParent As Object) As Boolean
        Dim sNativeStack As String = String.Empty

        Dim oSet As frmTrendLineSet

        Try
            oSet = New frmTrendLineSet
            oSet.Initialize(Me, moPCD)
            oSet.Text = TL("Cycle Lines Study Settings")
            oSet.ShowDialog()

            DoSettings = oSet.SettingsChanged
            oSet.Dispose()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Draws a 7-pixel box around each anchor in a highlight derived from the background colour. It
    ''' uses the XOR pen during a drag, so a repeat call erases the boxes.
    ''' </summary>
    Private Sub DrawSelection()
        Dim fX1 As Single
        Dim fY1 As Single
        Dim fX2 As Single
        Dim fY2 As Single

        Dim ePCDOrigDrawMode As enuPCDDrawMode
        Dim eNewLineStyle As enuLineStyle
        Dim nOrigLineWidth As Short

        fX1 = moPCD.XUserToDev(mfX1, mlScale)
        fY1 = moPCD.YUserToDev(mfY1, mlScale)
        fX2 = moPCD.XUserToDev(mfX2, mlScale)
        fY2 = moPCD.YUserToDev(mfY2, mlScale)

        ePCDOrigDrawMode = moPCD.DrawMode
        eNewLineStyle = moPCD.LineStyle
        nOrigLineWidth = moPCD.LineWidth

        moPCD.DrawMode = IIf(mbMouseIn = True, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen)

        moPCD.LineStyle = enuLineStyle.enuLineStyleSolid
        moPCD.LineWidth = 1
        moPCD.ForeColor = moSettings.lColor
        ' The box corners are already device coordinates, so scaling is switched off.
        moPCD.DrawScale = 0

        moPCD.Line(enuLineFlags.B, fX1 - 3, fY1 - 3, fX1 + 3, fY1 + 3, HighLightColor(moPCD.BackColor))
        moPCD.Line(enuLineFlags.B, fX2 - 3, fY2 - 3, fX2 + 3, fY2 + 3, HighLightColor(moPCD.BackColor))

        moPCD.LineStyle = eNewLineStyle
        moPCD.LineWidth = nOrigLineWidth
        moPCD.DrawMode = ePCDOrigDrawMode
    End Sub

    Private Sub SetDefaultSettings(ByRef abySettings() As Byte)
        Dim oDefSet As New CDrawSettingsCycleLines

        oDefSet.LoadFromBinary(abySettings)

        With moSettings
            .lColor = oDefSet.lColor
            .lLineStyle = oDefSet.lLineStyle
            .lLineWidth = oDefSet.lLineWidth
            .bShowAcrossTimeframes = oDefSet.bShowAcrossTimeframes
        End With

    End Sub

    ''' <summary>
    ''' Hit-tests a device point. An unplaced study always yields Point2; otherwise it checks that
    ''' the point is inside the chart rectangle, then the anchor boxes, then every cycle line.
    ''' Unless Draw has run, mfRec1, mfRec2 and mfDistance hold no computed spacing, and a 0 spacing
    ''' makes this return None.
    ''' </summary>
    Private Function DoSelection(ByVal x As Single, ByVal y As Single, ByVal fOri_X As Single, _
                                                            ByVal fOri_Y As Single, _
                                                            ByVal fWidth As Single, _
                                                            ByVal fHeight As Single, _
                                                            Optional ByRef bBoxes As Boolean = True) As enuSelect

        Dim fX1_ As Single
        Dim fX2_ As Single


        Dim fX1 As Single
        Dim fY1 As Single
        Dim fX2 As Single
        Dim fY2 As Single
        Dim fY As Single
        Dim fY_ As Single
        Dim nRec As Integer

        DoSelection = enuSelect.enuSelectNone
        If mbRealLine = False Then
            DoSelection = enuSelect.enuSelectPoint2
            Exit Function
        End If

        fX1 = moPCD.XUserToDev(mfX1, mlScale)
        fY1 = moPCD.YUserToDev(mfY1, mlScale)

        fX2 = moPCD.XUserToDev(mfX2, mlScale)
        fY2 = moPCD.YUserToDev(mfY2, mlScale)


        fX1_ = fOri_X
        fY = fOri_Y

        fX2_ = fOri_X + fWidth
        fY_ = fOri_Y + fHeight

        ' With no spacing nothing is hit, not even the anchor boxes.
        If mfDistance = 0 Then Exit Function

        If (x < Math.Min(fX1_, fX2_)) Then Exit Function
        If (x > Math.Max(fX1_, fX2_)) Then Exit Function
        If (y < Math.Min(fY, fY_)) Then Exit Function
        If (y > Math.Max(fY, fY_)) Then Exit Function


        If bBoxes = True Then
            ' The 3-pixel tolerance matches the ±3 boxes drawn by DrawSelection.
            If Math.Abs(x - fX1) <= 3 And Math.Abs(y - fY1) <= 3 Then
                DoSelection = enuSelect.enuSelectPoint1
                Exit Function
            End If

            If Math.Abs(x - fX2) <= 3 And Math.Abs(y - fY2) <= 3 Then
                DoSelection = enuSelect.enuSelectPoint2
                Exit Function
            End If
        End If

        ' Device Y of user Y 0, the lower end of the vertical segment being tested.
        fY1 = moPCD.YUserToDev(0, mlScale)

        'find right vertical line that intersects

        For nRec = mfRec2 To moDP.NumRec - 1 Step mfDistance

            fX2 = ConvertDateToTBO(moDP.Date(nRec), moDP, moSettings.bShowAcrossTimeframes, _
                                                           moSettings.nPeriod, _
                                                           moSettings.nCompression)

            'get dev coords
            fX1 = moPCD.XUserToDev(fX2, mlScale)

            ' Lines are visited left to right, so once one lies right of the press beyond the
            ' tolerance, no later line can match.
            If x < fX1 - 4 Then Exit For

            ' Accepts any point within 4 pixels of the segment from device Y 0 to that Y at this
            ' line's X.
            If PointOnLine(x, y, fX1, 0, fX1, fY1, 4) = True Then
                DoSelection = enuSelect.enuSelectAll
                Exit Function
            End If
        Next


        'find left vertical line that intersects

        For nRec = mfRec1 To 0 Step -mfDistance

            'get user coords

            fX2 = ConvertDateToTBO(moDP.Date(nRec), moDP, moSettings.bShowAcrossTimeframes, _
                                                           moSettings.nPeriod, _
                                                           moSettings.nCompression)

            'get dev coords
            fX1 = moPCD.XUserToDev(fX2, mlScale)

            ' Lines are visited right to left, so once one lies left of the press beyond the
            ' tolerance, no later line can match.
            If x > fX1 + 4 Then Exit For

            If PointOnLine(x, y, fX1, 0, fX1, fY1, 4) = True Then
                DoSelection = enuSelect.enuSelectAll
                Exit Function
            End If
        Next

    End Function

    ''' <summary>
    ''' Maps each anchor X to a record with FindRecordByTBO and clamps negative results to 0. The
    ''' spacing is the absolute record difference, so anchor order does not matter; for example,
    ''' records 25 and 10 give 15.
    ''' </summary>
    Private Sub CalculateCycleLines()
        mfRec1 = moDP.FindRecordByTBO(mfX1)
        mfRec2 = moDP.FindRecordByTBO(mfX2)

        If mfRec1 < 0 Then mfRec1 = 0
        If mfRec2 < 0 Then mfRec2 = 0

        ' When both ends fall on the same record, there is no spacing and mfDistance is set to 0.
        If mfRec1 = mfRec2 Then mfDistance = 0 : Exit Sub

        mfDistance = Math.Abs(mfRec1 - mfRec2)

    End Sub

    ''' <summary>
    ''' Settings must exist before Initialize or SetSettings, which both read and write them.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        moSettings = New CDrawSettingsCycleLines()
    End Sub

End Class
