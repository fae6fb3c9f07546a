' Implements a chart drawing object that draws a sine wave along a straight baseline between two
' anchors (mfX1, mfY1) and (mfX2, mfY2), with amplitude and frequency held in moSettings. For a
' real line with both stored dates set, Initialize and SetSettings turn moSettings' dates into X
' anchors through ConvertDateToTBO, and GetSettings converts the anchors back before WriteToBinary
' serializes them. Mouse editing runs MouseDown, then MouseMove, then MouseUp. DoSelection decides
' which part was hit, MouseDown snapshots the starting values, and MouseMove moves an endpoint,
' reshapes amplitude or frequency, or shifts the whole wave. MouseUp rounds X, redraws and calls
' GraphChange when an anchor moved. Draw, DrawSelection and MouseUp share the plot rectangle last
' stored by Draw or MouseDown.
Imports System.Runtime.InteropServices
Imports System.Math
Imports ZenveLor
Imports VelnoMex.modGraphUtils
Imports VTGraphs110.modGraphMain

''' <summary>
''' ComClass takes the class ID and interface ID that COM clients bind to, so these GUIDs must stay
''' unchanged for registered clients to keep finding the class.
''' </summary>
<ComClass("2D727F82-290F-4F46-8F85-6CD4BCE2D236", "B9EADB90-455F-4D83-831F-C3B67E6A16BC")> _
Public Class CDrawSineWave
    Inherits CGraphBase

'Variables
    ' Sine wave structure
    Private moPCD As IOTPicture                 'PCD the line is drawn on
    ''' <summary>
    ''' Part grabbed at the last left MouseDown; MouseMove dispatches on it and MouseUp resets it to
    ''' enuSelectNone.
    ''' </summary>
    Private mnSelect As CDrawSineWave.enuSelect 'Sine wave part selected
    ''' <summary>
    ''' Changed only through the Selected property; when true, Draw also paints the handles and a
    ''' solid baseline.
    ''' </summary>
    Private mbSelected As Boolean               'Whether or not the line is currently selected
    ''' <summary>
    ''' False until anchors exist. While false, DoSelection always answers enuSelectPoint2 and the
    ''' next left MouseDown places both anchors at the click. It is also serialized as nRealLine.
    ''' </summary>
    Private mbRealLine As Boolean               'Whether or not the line has X1, X2, Y1, Y2 points
    ''' <summary>
    ''' True between a MouseDown that hit a part and its MouseUp; it gates MouseMove and MouseUp and
    ''' switches drawing to the XOR pen.
    ''' </summary>
    Private mbMouseIn As Boolean
    Private moSettings As CDrawSettingsSineWave
    ''' <summary>
    ''' Anchors in user units: X in the scale ConvertDateToTBO returns, Y as price; point 1 and
    ''' point 2 are the two ends of the baseline.
    ''' </summary>
    Private mfX1 As Single
    Private mfX2 As Single
    Private mfY1 As Single
    Private mfY2 As Single
    ' Original values before modifying
    Private mfX1Orig As Single
    Private mfX2Orig As Single
    Private mfY1Orig As Single
    Private mfY2Orig As Single
    ''' <summary>
    ''' Frequency at MouseDown; MouseMove divides this value rather than the current frequency, so
    ''' successive move events do not compound.
    ''' </summary>
    Private mfFreqOrig As Single
    ' Mouse tracking coordinates
    Private mfX As Single
    ''' <summary>
    ''' Together with mfX, the last mouse position in user units; an enuSelectAll drag shifts both
    ''' anchors by the change from it.
    ''' </summary>
    Private mfY As Single
    ''' <summary>
    ''' Plot origin and size from the latest Draw or MouseDown; MouseUp reuses them to redraw and
    ''' DoSelection receives them as the hit area.
    ''' </summary>
    Private mfOri_X As Single
    Private mfOri_Y As Single
    Private mfWidth As Single
    Private mfHeight As Single

#Region "Enums"
    ''' <summary>
    ''' Hit results of DoSelection, which tests endpoint boxes first, then the amplitude lines, then
    ''' the baseline (frequency), then the band between the amplitude lines (move all).
    ''' </summary>
    Private Enum enuSelect
        enuSelectNone = 0
        enuSelectPoint1 = 1
        enuSelectPoint2 = 2
        enuSelectAmplitude = 3
        enuSelectFrequency = 4
        enuSelectAll = 5
    End Enum

#End Region

#Region "Interface to child object(s)"

    ''' <summary>
    ''' Stores the plot rectangle for later redraws and paints handles when selected, then draws the
    ''' wave using the style, width and color from settings. It restores the saved draw mode and
    ''' leaves DrawScale at 0.
    ''' </summary>
    Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        'This function draws a sine wave
        Dim sStack As String = String.Empty
       
        Try
            ' Nothing is drawn until both a picture and a data source are bound and the data
            ' source has records.
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub
            'Get parameters for other functions
            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight
            'Draw selection
            If mbSelected Then DrawSelection()
            'If no length do not draw trend
            If mfX1 = mfX2 And mfY1 = mfY2 Then Exit Sub
            ' Reached only with a non-zero baseline; right after the first click both anchors
            ' coincide, so only the handles drawn above appear.
            Dim nDrawMode As enuPCDDrawMode
            Dim lStyle As enuLineStyle
            ' The draw mode is saved for restoring at the end; while dragging the XOR pen is used,
            ' so drawing the same wave twice erases it, otherwise the copy pen.
            nDrawMode = moPCD.DrawMode
            lStyle = moSettings.lLineStyle
            'Set line attributes
            moPCD.DrawMode = IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen)
            ' mlScale applies only during this drawing; DrawScale goes back to 0, the scale
            ' DrawSelection uses for its device-coordinate boxes.
            moPCD.DrawScale = mlScale
            moPCD.ForeColor = moSettings.lColor
            moPCD.LineStyle = lStyle
            moPCD.LineWidth = moSettings.lLineWidth
            'Draw real line
            moPCD.SineWave(mfX1, mfY1, mfX2, mfY2, moSettings.fAmplitude, moSettings.fFrequency, lStyle, moSettings.lColor, 0, 0, 0)
            ' A selected wave also shows its baseline as a solid straight line, the line that
            ' DoSelection's frequency test and the middle handle refer to.
            If mbSelected Then
                moPCD.LineStyle = enuLineStyle.enuLineStyleSolid
                moPCD.Line(0, mfX1, mfY1, mfX2, mfY2, moSettings.lColor)
            End If
            'Set back to original values before leaving
            moPCD.DrawScale = 0
            moPCD.DrawMode = nDrawMode
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            ' Only exceptions accepted by the FilterNativeException filter are caught; sStack,
            ' passed to it, is appended to the logged text. After a caught exception a Function
            ' falls through and returns its type's default value.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
        
    End Sub

    ''' <summary>
    ''' Maps a property id from enuTrendlineProp or enuGraphProp to a field. Date ids are computed
    ''' from the current X anchors with ConvertTBOToDate, or return Now when no data source is
    ''' bound. Unknown ids return 0.
    ''' </summary>
    Public Overrides Function GetProperties(ByVal nPropId As Short) As Object
        'Return requested property value
        Dim sStack As String = String.Empty
        Try
            Select Case nPropId
                Case enuTrendlineProp.enuLinePropStyle : Return moSettings.lLineStyle
                Case enuTrendlineProp.enuLinePropWidth : Return moSettings.lLineWidth
                Case enuTrendlineProp.enuLinePropColor : Return moSettings.lColor
                Case enuTrendlineProp.enuLinePropDate1 : If Not moDP Is Nothing Then Return ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression) Else Return Now()
                Case enuTrendlineProp.enuLinePropDate2 : If Not moDP Is Nothing Then Return ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression) Else Return Now()
                ' Prices come from the live anchors, not from the fY values stored in settings,
                ' which GetSettings refreshes only when saving.
                Case enuTrendlineProp.enuLinePropPrice1 : Return mfY1
                Case enuTrendlineProp.enuLinePropPrice2 : Return mfY2
                Case enuTrendlineProp.enuLinePropTag : Return moSettings.lTag
                Case enuGraphProp.enuGraphType : Return moSettings.GraphType
                Case enuGraphProp.enuGraphPropChartZone : Return moSettings.nChartZone
                Case enuGraphProp.enuGraphPropDataPeriod : Return moSettings.nPeriod
                Case enuGraphProp.enuGraphPropDataCompression : Return moSettings.nCompression
                Case enuGraphProp.enuGraphTPExchange : Return moSettings.sTPExchange
                Case enuGraphProp.enuGraphPropShowAcrossAllTimeframes : Return moSettings.bShowAcrossTimeframes
                Case Else : Return 0
            End Select
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
        
    End Function

    ''' <summary>
    ''' Refreshes the serialized fields from the live anchors, then returns WriteToBinary's bytes;
    ''' when IsEmpty is true it returns Nothing.
    ''' </summary>
    Public Overrides Function GetSettings() As Byte()
        
        'Return graph line settings in binary form
        Dim sStack As String = String.Empty
        
        'This operation doesn't apply to an empty graph
        Try
            If IsEmpty Then Return Nothing
            'If specific chart
            If Not moDP Is Nothing Then
                ' Dates are rewritten only when the chart's periodicity and compression equal
                ' those stored with the graph, so a graph viewed on another timeframe keeps its
                ' saved dates. Prices are copied whenever a data source is bound.
                If moDP.Periodicity = moSettings.nPeriod AndAlso moDP.Compression = moSettings.nCompression Then
                    moSettings.dX1 = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    moSettings.dX2 = ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                End If
                moSettings.fY1 = mfY1
                moSettings.fY2 = mfY2
            End If
            ' CByte(True) is 255 and CByte(False) is 0; SetSettings turns any nonzero value back
            ' into True.
            moSettings.nRealLine = CByte(mbRealLine)
            Return moSettings.WriteToBinary
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
        
    End Function

    ''' <summary>
    ''' Returns the tag number held in settings, the same field that SetTag and the tag property id
    ''' write.
    ''' </summary>
    Public Overrides Function GetTag() As Object
        Dim sStack As String = String.Empty
        
        Try
            Return moSettings.lTag
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
        
    End Function

    ''' <summary>
    ''' Binds the picture and data source and stops there if no data source is given. A new line
    ''' takes appearance defaults from the picture, or the palette's graph-line color, and adopts
    ''' the chart's period, compression and exchange. A real line converts its stored dates into X
    ''' anchors.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As COTDPBase)
        Dim sStack As String = String.Empty
        Dim oVal As Object
        
        Try
            moDP = oDP : moPCD = oPicture
            If moDP Is Nothing Then Exit Sub
            'If it is not a real line, get default values 
            If Not mbRealLine Then
                ' When GetDefaultSettings returns True, oVal holds a settings blob; only color,
                ' style, width and the across-timeframes flag are taken from it.
                If moPCD.GetDefaultSettings(moSettings.GraphType, oVal) Then
                    SetDefaultSettings(oVal)
                Else
                    moSettings.lColor = moPCD.Palette(enuPCDPalette.enuPalGraphLine)
                End If
                ' Recording the chart's period and compression here is what GetSettings and
                ' IsOutdated later compare against to tell whether the graph is on its own
                ' timeframe.
                moSettings.nPeriod = moDP.Periodicity
                moSettings.nCompression = moDP.Compression
                moSettings.sTPExchange = moDP.TradePeriodPC.Exchange
            Else
                'Verify that real line has valid coordinates
                If moSettings.dX1 <> Date.FromOADate(0) And moSettings.dX2 <> Date.FromOADate(0) Then
                    'Translate graph from dates to percentage of page coordinates
                    mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    ' Prices need no conversion; only X depends on the chart's time axis.
                    mfY1 = moSettings.fY1
                    mfY2 = moSettings.fY2
                Else
                    ' A stored date equal to Date.FromOADate(0) counts as unset, so the line is
                    ' treated as new and the next left MouseDown places it again.
                    mbRealLine = False
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
        
    End Sub

    ''' <summary>
    ''' True only when a data source is bound, the graph is not selected, and either X anchor is 0
    ''' or less or the baseline has zero length. For example, mfX1 = 0 while unselected makes
    ''' GetSettings return Nothing. With no data source it is never empty.
    ''' </summary>
    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            Dim sStack As String = String.Empty
            
            Try
                Return Not moDP Is Nothing And Not mbSelected And (mfX1 <= 0 Or mfX2 <= 0 Or (mfX1 = mfX2 And mfY1 = mfY2))
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
            End Try
            
        End Get
    End Property

    ''' <summary>
    ''' Compares the stored graph with a changed region given as a date range and a rectangle in the
    ''' units ConvertDateToTBO returns. It returns True when a stored date lies outside dMinX..dMaxX
    ''' or compression is 0 or less. It returns False when an anchor is inside the rectangle or the
    ''' line is clipped to it; otherwise the result depends on the timeframe match.
    ''' </summary>
    Public Overrides Function IsOutdated(ByVal oDP As COTDPBase, _
                                         ByVal dMinX As Date, _
                                         ByVal dMaxX As Date, _
                                         ByVal fX1 As Single, _
                                         ByVal fY1 As Single, _
                                         ByVal fX2 As Single, _
                                         ByVal fY2 As Single) As Boolean
        Dim sStack As String = String.Empty
        Dim bStartInRect As Boolean, bEndInRect As Boolean
        Dim tPoint1 As TypePoint, tPoint2 As TypePoint
        Dim tMin As TypePoint, tMax As TypePoint
        Dim tP1 As TypePoint, tP2 As TypePoint
        Dim oSS As CDrawSettingsSineWave

        Try

            'If boundaries switched, swap the minimum and maximum values
            If dMinX > dMaxX Then Dim dSwap As Date : dSwap = dMinX : dMinX = dMaxX : dMaxX = dSwap

            'Rectangle defining modified area
            tMin.dX = Min(fX1, fX2)
            ' Min/Max normalize the corners so they may come in any order; fX1 = 10 and fX2 = 4
            ' give an X range of 4 to 10.
            tMin.dY = Min(fY1, fY2)
            tMax.dX = Max(fX1, fX2)
            tMax.dY = Max(fY1, fY2)

            oSS = moSettings

            'First perform a simple test to see if the line start or ending points are in the rectangle
            If oSS.dX1 < dMinX Or oSS.dX1 > dMaxX Or oSS.dX2 < dMinX Or oSS.dX2 > dMaxX Then Return True
            'Translate line coordinates into TBO
            If oSS.nCompression <= 0 Then Return True
            ' With across-timeframes on, dates are converted on the chart's own periodicity and
            ' compression; otherwise on the period and compression stored with the graph.
            If oSS.bShowAcrossTimeframes Then
                'TBO is always OK
                tP1.dX = oDP.ConvertDateToTBO(oSS.dX1, oDP.Periodicity, oDP.Compression) : tP1.dY = oSS.fY1
                tP2.dX = oDP.ConvertDateToTBO(oSS.dX2, oDP.Periodicity, oDP.Compression) : tP2.dY = oSS.fY2
            Else
                tP1.dX = oDP.ConvertDateToTBO(oSS.dX1, oSS.nPeriod, oSS.nCompression) : tP1.dY = oSS.fY1
                tP2.dX = oDP.ConvertDateToTBO(oSS.dX2, oSS.nPeriod, oSS.nCompression) : tP2.dY = oSS.fY2
            End If
            bStartInRect = PointInRect(tP1, tMin, tMax, True)
            bEndInRect = PointInRect(tP2, tMin, tMax, True)
            'Return true if one of the points is in the rectangle
            If bStartInRect Or bEndInRect Then Return False
            'Test if end points are included between start and end points
            oSS = Nothing
            ' When IntersectLineRect reports a crossing, the stored dates and prices are replaced
            ' with the points it returns, converted back with the same timeframe choice as above,
            ' and False is returned.
            If IntersectLineRect(tP1, tP2, tMin, tMax, tPoint1, tPoint2) Then
                With moSettings
                    If .bShowAcrossTimeframes Then
                        .dX1 = oDP.ConvertTBOToDate(tPoint1.dX, oDP.Periodicity, oDP.Compression)
                        .dX2 = oDP.ConvertTBOToDate(tPoint2.dX, oDP.Periodicity, oDP.Compression)
                    Else
                        .dX1 = oDP.ConvertTBOToDate(tPoint1.dX, .nPeriod, .nCompression)
                        .dX2 = oDP.ConvertTBOToDate(tPoint2.dX, .nPeriod, .nCompression)
                    End If
                    .fY1 = tPoint1.dY
                    .fY2 = tPoint2.dY
                End With
            Else
                'No intersection but compression does not match? Just remove the graph from cache
                If moSettings.nPeriod <> oDP.Periodicity OrElse moSettings.nCompression <> oDP.Compression Then
                    ' With no crossing, a graph stored for a different period or compression than
                    ' the chart returns False, and one on the chart's own timeframe returns True.
                    Return False
                Else
                    Return True
                End If
            End If

            'Everything went fine
            Return False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
        
    End Function

    ''' <summary>
    ''' Records the plot rectangle, closes any drag whose MouseUp was lost, then hit-tests. Only a
    ''' left press snapshots the starting values, sets mnSelect, starts a drag when a part was hit
    ''' and stores the press position. Any button sets the return value and Selected from the hit.
    ''' </summary>
    Public Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        'Check if mouse went down on graph
        'Mouse down selects the graph
        Dim sStack As String = String.Empty
        Try
            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function
            'If a mouse up event is missed, mouse up
            If mbMouseIn Then MouseUp(nButton, nShift, fX, fY, fOri_X, fOri_Y, fWidth, fHeight) : mbMouseIn = False
            Dim nSelect As enuSelect
            nSelect = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
            If CBool(nButton And enuMouseButtons.enuLeftButton) Then
                'Save original values so that delta's are correctly calculated during modification process
                mfX1Orig = mfX1 : mfX2Orig = mfX2 : mfY1Orig = mfY1 : mfY2Orig = mfY2
                mfFreqOrig = moSettings.fFrequency
                mnSelect = nSelect
                mbMouseIn = (mnSelect <> enuSelect.enuSelectNone)
                ' The press position in user units is the starting point for enuSelectAll shifts
                ' in MouseMove.
                mfX = moPCD.XDevToUser(fX, mlScale) : mfY = moPCD.YDevToUser(fY, mlScale)
                'If easy creation not activated, insert line manually
                If Not mbRealLine Then
                    ' For a new line DoSelection returned enuSelectPoint2, so the drag that
                    ' follows moves point 2 while point 1 stays at the press. For example,
                    ' pressing at (50, 1.2) sets both anchors there, and dragging to (60, 1.5)
                    ' moves point 2 to (60, 1.5).
                    mbRealLine = True : mfX1 = mfX : mfX2 = mfX : mfY1 = mfY : mfY2 = mfY
                End If
            End If
            'Set selection status
            MouseDown = (nSelect <> enuSelect.enuSelectNone) : Selected = (nSelect <> enuSelect.enuSelectNone)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
        
    End Function

    ''' <summary>
    ''' Applies the drag to the part chosen at MouseDown and returns True while a drag is active.
    ''' fX1 and fY1 receive the mouse position in user units, snapped by PriceMagnet only when an
    ''' endpoint is dragged.
    ''' </summary>
    Public Overrides Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        'Returns true if the action will modify the graph
        'This function draws the graph when it is in the process of being built
        Dim sStack As String = String.Empty
        Dim fX1 As Single, fY1 As Single
        Dim fX2 As Single, fY2 As Single
        Dim fVT1 As Single, fVT2 As Single, fVP1 As Single, fVP2 As Single
        Dim bPriceMagnet As Boolean
        
        Try
            If Not mbMouseIn Or moPCD Is Nothing Or moDP Is Nothing Then Exit Function
            MouseMove = True
            'Apply priceMagnet if relevant
            bPriceMagnet = moPCD.PriceMagnet And (mnSelect = enuSelect.enuSelectPoint1 Or mnSelect = enuSelect.enuSelectPoint2)
            moPCD.PointDevToUser(fX, fY, fX1, fY1, bPriceMagnet, mlScale)
            'Set coordinates according to what happened
            Select Case mnSelect
                Case enuSelect.enuSelectPoint1 : mfX1 = fX1 : mfY1 = fY1
                Case enuSelect.enuSelectPoint2 : mfX2 = fX1 : mfY2 = fY1
                ' Amplitude is the mouse's device-Y distance from the baseline at the mouse X,
                ' divided by half the baseline's vertical span. With point 1 at device (100,200),
                ' point 2 at (300,100) and the mouse at (200,120), the baseline is at 150 and the
                ' half span is -50, so the amplitude is |(120-150)/-50| = 0.6.
                Case enuSelect.enuSelectAmplitude
                    'Calculate amplitude according to coordinates on screen
                    moPCD.PointUserToDev(mfX2, mfY2, fVT1, fVP1, bPriceMagnet, mlScale)
                    moPCD.PointUserToDev(mfX1, mfY1, fVT2, fVP2, bPriceMagnet, mlScale)
                    'On mouse move, determine size of box based on mouse position
                    moSettings.fAmplitude = Abs(((fY - (fVP2 + (fVP1 - fVP2) / (fVT1 - fVT2) * (fX - fVT2))) / ((fVP1 - fVP2) / 2!)))
                ' Frequency is the MouseDown frequency divided by twice the fraction of the
                ' baseline's device width from point 1 to the mouse X. For example, with
                ' mfFreqOrig 2, anchors at X 100 and 300 and the mouse at 150, the fraction is
                ' 0.25, the divisor 0.5 and the frequency 4. A mouse on point 1's X or a vertical
                ' baseline leaves it unchanged.
                Case enuSelect.enuSelectFrequency
                    'Calculate frequency according to coordinates on screen
                    moPCD.PointUserToDev(mfX2, mfY2, fVT1, fVP1, bPriceMagnet, mlScale)
                    moPCD.PointUserToDev(mfX1, mfY1, fVT2, fVP2, bPriceMagnet, mlScale)
                    'On mouse move, determine Frequency to use based on mouse Y location and the frequency factor at the time of the mouse down
                    If fX <> fVT2 AndAlso fVT1 <> fVT2 Then
                        moSettings.fFrequency = Abs(mfFreqOrig / (((fX - fVT2) * 2) / (fVT1 - fVT2)))
                    End If
                ' Both anchors shift by the mouse change since the previous event, so the baseline
                ' keeps its length and slope and the amplitude and frequency stay as they are.
                Case enuSelect.enuSelectAll
                    mfX1 = mfX1 + (fX1 - mfX) : mfY1 = mfY1 + (fY1 - mfY)
                    mfX2 = mfX2 + (fX1 - mfX) : mfY2 = mfY2 + (fY1 - mfY)
            End Select
            'Save values
            mfX = fX1 : mfY = fY1
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
        
    End Function

    ''' <summary>
    ''' Ends a drag: it rounds the anchors, redraws, clears the selected part and calls GraphChange
    ''' only when an anchor differs from its MouseDown value, so amplitude or frequency edits alone
    ''' do not call it. Returns True whenever a drag was active.
    ''' </summary>
    Public Overrides Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        'Returns true if the action modifies the graph
        Dim sStack As String = String.Empty
        
        Try
            If Not mbMouseIn Or moPCD Is Nothing Or moDP Is Nothing Then Exit Function
            ' Cleared before Draw so the redraw uses the copy pen rather than XOR, leaving a solid
            ' final image.
            mbMouseIn = False
            'Stop mouse down event
            'Correct for crosshairs
            RoundLineX(mfX1, mfY1, mfX2, mfY2)
            ' Math.Round on a Double rounds halves to even, so an X of 2.5 becomes 2 and 3.5
            ' becomes 4.
            mfX1 = CSng(Math.Round(CDbl(mfX1)))
            mfX2 = CSng(Math.Round(CDbl(mfX2)))
            'Redraw graph otherwise it will be multi-colored
            Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)
            'Reset selection variables
            mnSelect = enuSelect.enuSelectNone
            If mfX1Orig <> mfX1 Or mfX2Orig <> mfX2 Or mfY1Orig <> mfY1 Or mfY2Orig <> mfY2 Then
                moPCD.GraphChange(Me)
            End If
            MouseUp = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
        
    End Function

    ''' <summary>
    ''' Class label followed by the data source's symbol when one is bound.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        'Return object name
        Get
            Dim sStack As String = String.Empty
            
            Try
                Name = "CDrawSineWave: "
                If Not moDP Is Nothing Then Name &= moDP.Symbol
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
            End Try
            
        End Get
    End Property

    ''' <summary>
    ''' The setter draws handles only on an actual change, so assigning the current value draws
    ''' nothing.
    ''' </summary>
    Public Overrides Property Selected() As Boolean
        Get
            'Return selected property
            Dim sStack As String = String.Empty
            
            Try
                ' Set changes mbSelected, which controls drawing of the handles.
                Selected = mbSelected
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
            End Try
            
        End Get
        Set(ByVal Value As Boolean)
            'Change selection
            If mbSelected <> Value Then mbSelected = Value : DrawSelection()
        End Set
    End Property

    ''' <summary>
    ''' Mirror of GetProperties. Date ids convert through ConvertDateToTBO and are ignored without a
    ''' data source, and unknown ids do nothing. Only the across-timeframes flag calls GraphChange,
    ''' and only when a picture is bound.
    ''' </summary>
    Public Overrides Sub SetProperties(ByVal nPropId As Short, ByVal Value As Object)
        'Sets the property value
        Dim sStack As String = String.Empty
        Dim bUpdateCrtl As Boolean
        
        Try
            Select Case nPropId
                Case enuTrendlineProp.enuLinePropStyle : moSettings.lLineStyle = CInt(Value)
                Case enuTrendlineProp.enuLinePropWidth : moSettings.lLineWidth = CInt(Value)
                Case enuTrendlineProp.enuLinePropColor : moSettings.lColor = CInt(Value)
                Case enuTrendlineProp.enuLinePropDate1 : If Not moDP Is Nothing Then mfX1 = ConvertDateToTBO(CDate(Value), moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                Case enuTrendlineProp.enuLinePropDate2 : If Not moDP Is Nothing Then mfX2 = ConvertDateToTBO(CDate(Value), moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                Case enuTrendlineProp.enuLinePropPrice1 : mfY1 = CSng(Value)
                Case enuTrendlineProp.enuLinePropPrice2 : mfY2 = CSng(Value)
                Case enuTrendlineProp.enuLinePropTag : moSettings.lTag = CInt(Value)
                Case enuGraphProp.enuGraphType : moSettings.GraphType = CType(Value, enuGraphType)
                Case enuGraphProp.enuGraphPropChartZone : moSettings.nChartZone = CType(Value, enuPCDChartZone)
                Case enuGraphProp.enuGraphPropDataPeriod : moSettings.nPeriod = CType(Value, enuPeriodicity)
                Case enuGraphProp.enuGraphPropDataCompression : moSettings.nCompression = CShort(Value)
                Case enuGraphProp.enuGraphTPExchange : moSettings.sTPExchange = CType(Value, String)
                Case enuGraphProp.enuGraphPropShowAcrossAllTimeframes : moSettings.bShowAcrossTimeframes = CType(Value, Boolean) : bUpdateCrtl = True
                Case Else
            End Select
            If bUpdateCrtl And Not moPCD Is Nothing Then moPCD.GraphChange(Me)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
        
    End Sub

    ''' <summary>
    ''' Loads all settings from the bytes, then restores the anchors for a real line when a data
    ''' source is bound and both stored dates are set. Otherwise the anchors keep their previous
    ''' values and mbRealLine stays as loaded.
    ''' </summary>
    Public Overrides Sub SetSettings(ByVal oValue As Byte())
        'Set graph line binary settings
        Dim sStack As String = String.Empty
        
        Try

            moSettings.LoadFromBinary(oValue)
            'Duplicate type to mbRealLine to avoid having a COM property called Type
            mbRealLine = moSettings.nRealLine
            'If real line, set into position
            If mbRealLine And Not moDP Is Nothing Then
                If Not moSettings.dX1 = Date.FromOADate(0) And Not moSettings.dX2 = Date.FromOADate(0) Then
                    mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    mfY1 = moSettings.fY1 : mfY2 = moSettings.fY2
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
        
    End Sub

    ''' <summary>
    ''' Stores the tag through CInt into the same field that GetTag and the tag property id use.
    ''' </summary>
    Public Overrides Sub SetTag(ByVal oValue As Object)
        Dim sStack As String = String.Empty
        
        Try
            moSettings.lTag = CInt(oValue)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
        
    End Sub

    ''' <summary>
    ''' Reports the sine-wave type regardless of settings' GraphType, which GetProperties returns
    ''' separately.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As enuGraphType
        Get
            Dim sStack As String = String.Empty
            
            Try
                Type = enuGraphType.enuGraphTypeSineWave
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
            End Try
            
        End Get
    End Property

    ''' <summary>
    ''' Hit test only, with the endpoint boxes disabled, so it returns True for an amplitude line,
    ''' the baseline or the band between the amplitude lines. A line without anchors always reports
    ''' True, because DoSelection answers enuSelectPoint2 for it.
    ''' </summary>
    Public Overrides Function Delete(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sStack As String = String.Empty
        Dim nSelect As enuSelect
        
        Try
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function
            'Stop mouse down event
            nSelect = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight, False)
            Delete = nSelect <> enuSelect.enuSelectNone
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
        
    End Function

    ''' <summary>
    ''' Shows the trend-line settings dialog modally with its title passed through TL, returns the
    ''' dialog's SettingsChanged flag, then disposes the dialog.
    ''' </summary>
    Public Overrides Function DoSettings(ByVal oParent As Object) As Boolean
        Dim sStack As String = String.Empty
        
        Try
            Dim frmD As New frmTrendLineSet()
            'Pass variables
            frmD.Initialize(Me, moPCD)
            'Launch settings dialog
            frmD.Text = TL("Sine Wave Line Settings")
            frmD.ShowDialog()
            'Return done
            DoSettings = frmD.SettingsChanged
            frmD.Dispose()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
        
    End Function

#End Region

    ''' <summary>
    ''' Draws boxes spanning ±3 device units at each anchor, at the baseline midpoint and on each
    ''' amplitude line above and below it: the spots DoSelection tests. Style, width and draw mode
    ''' are restored; ForeColor and DrawScale are left as set here.
    ''' </summary>
    Private Sub DrawSelection()
        'Draw selection around object
        Dim nCX As Single, nCY As Single, nCMidX As Single, nCMidY As Single
        Dim nX1 As Single, nY1 As Single, nX2 As Single, nY2 As Single
        Dim nDrawMode As enuPCDDrawMode
        Dim lStyle As enuLineStyle
        Dim nCurrWidth As Short

        nX1 = moPCD.XUserToDev(mfX1, mlScale) : nY1 = moPCD.YUserToDev(mfY1, mlScale)
        nX2 = moPCD.XUserToDev(mfX2, mlScale) : nY2 = moPCD.YUserToDev(mfY2, mlScale)
        nDrawMode = moPCD.DrawMode
        lStyle = moPCD.LineStyle
        nCurrWidth = moPCD.LineWidth
        'Set draw mode
        moPCD.DrawMode = IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen)
        moPCD.LineStyle = enuLineStyle.enuLineStyleDot
        moPCD.LineWidth = 1
        moPCD.ForeColor = moSettings.lColor
        'Draw selection squares
        moPCD.DrawScale = 0
        moPCD.Line(22, nX1 - 3, nY1 - 3, nX1 + 3, nY1 + 3, HighLightColor(moPCD.BackColor))
        moPCD.Line(22, nX2 - 3, nY2 - 3, nX2 + 3, nY2 + 3, HighLightColor(moPCD.BackColor))
        nCMidX = (nX1 + nX2) / 2
        ' Midpoint Y is interpolated along the baseline. For example, anchors at device (100,200)
        ' and (300,100) give the midpoint (200,150), and amplitude 0.6 puts the amplitude boxes at
        ' Y 120 and 180.
        nCMidY = nY1 + ((nCMidX - nX1) * (nY2 - nY1) / (nX2 - nX1))
        moPCD.Line(22, nCMidX - 3, nCMidY + (moSettings.fAmplitude * (nY2 - nY1) / 2) - 3, nCMidX + 3, nCMidY + (moSettings.fAmplitude * (nY2 - nY1) / 2) + 3, HighLightColor(moPCD.BackColor))
        moPCD.Line(22, nCMidX - 3, nCMidY - (moSettings.fAmplitude * (nY2 - nY1) / 2) - 3, nCMidX + 3, nCMidY - (moSettings.fAmplitude * (nY2 - nY1) / 2) + 3, HighLightColor(moPCD.BackColor))
        moPCD.Line(22, nCMidX - 3, nCMidY - 3, nCMidX + 3, nCMidY + 3, HighLightColor(moPCD.BackColor))
        'Reset variables
        moPCD.LineStyle = lStyle : moPCD.LineWidth = nCurrWidth : moPCD.DrawMode = nDrawMode
    End Sub

    ''' <summary>
    ''' Copies only color, style, width and the across-timeframes flag from a settings blob, leaving
    ''' amplitude, frequency, anchors and timeframe untouched; Initialize uses it for new lines.
    ''' </summary>
    Private Sub SetDefaultSettings(ByRef abySettings() As Byte)
        'This function will retrieve a subset of the settings and set the defaults with it
        Dim oLS As New CDrawSettingsSineWave
        'Load settings from binary
        oLS.LoadFromBinary(abySettings)
        'Apply only relevant settings to current settings object
        With moSettings
            .lColor = oLS.lColor : .lLineStyle = oLS.lLineStyle
            .lLineWidth = oLS.lLineWidth : .bShowAcrossTimeframes = oLS.bShowAcrossTimeframes
        End With
    End Sub

    ''' <summary>
    ''' Hit-tests a device point. A line without anchors returns enuSelectPoint2 so that the first
    ''' drag sizes it. Otherwise the point must lie in the plot rectangle. Then, in order, the
    ''' anchor boxes (when bBoxes is set) are tested, followed, inside the baseline's X range, by
    ''' the amplitude lines, the baseline and the band, each within 3 device units.
    ''' </summary>
    Private Function DoSelection(ByVal x As Single, ByVal y As Single, _
                                 ByVal fOri_X As Single, ByVal fOri_Y As Single, _
                                 ByVal fWidth As Single, ByVal fHeight As Single, _
                                 Optional ByRef bBoxes As Boolean = True) As enuSelect
        'Test if a position in screen coordinates is located inside the sine wave
        'If bBoxes is true, then we test for small square boxes as well
        Dim fX As Single, fY As Single
        Dim fX1 As Single, fY1 As Single, fX2 As Single, fY2 As Single
        Dim fOBX1 As Single, fOBY1 As Single, fOBX2 As Single, fOBY2 As Single

        DoSelection = enuSelect.enuSelectNone
        If Not mbRealLine Then Return enuSelect.enuSelectPoint2
        fX1 = moPCD.XUserToDev(mfX1, mlScale) : fY1 = moPCD.YUserToDev(mfY1, mlScale)
        fX2 = moPCD.XUserToDev(mfX2, mlScale) : fY2 = moPCD.YUserToDev(mfY2, mlScale)
        fOBX1 = fOri_X : fOBY1 = fOri_Y : fOBX2 = fOri_X + fWidth : fOBY2 = fOri_Y + fHeight
        'First do a simple test on general rectangle instead of more complex intersectsinewave function
        'Return true if rectangle intersects with line
        If x >= Min(fOBX1, fOBX2) And x <= Max(fOBX1, fOBX2) And _
           y >= Min(fOBY1, fOBY2) And y <= Max(fOBY1, fOBY2) Then
            ' fY is the baseline's device Y at the point's X; anchors (100,200) and (300,100) with
            ' x = 200 give 150.
            fY = fY1 + ((fY2 - fY1) * (x - fX1) / (fX2 - fX1))
            If bBoxes AndAlso Abs(x - fX1) <= 3 And Abs(y - fY1) <= 3 Then
                'This block tests if we clicked inside the small squares
                Return enuSelect.enuSelectPoint1
            ElseIf bBoxes AndAlso Abs(x - fX2) <= 3 And Abs(y - fY2) <= 3 Then
                Return enuSelect.enuSelectPoint2
            ElseIf x >= Min(fX1, fX2) AndAlso x <= Max(fX1, fX2) Then
                ' The amplitude lines sit at amplitude times half the signed vertical span from
                ' the baseline, where DrawSelection puts its boxes. With amplitude 0.6 in the
                ' example, a click at y = 122 is within 3 of 120 and selects amplitude.
                If Abs(y - (fY + (moSettings.fAmplitude * (fY2 - fY1) / 2!))) <= 3 OrElse _
                   Abs(y - (fY - (moSettings.fAmplitude * (fY2 - fY1) / 2!))) <= 3 Then
                    Return enuSelect.enuSelectAmplitude
                ElseIf Abs(y - fY) <= 3 Then
                    Return enuSelect.enuSelectFrequency
                ElseIf y < fY + (moSettings.fAmplitude * Abs(fY2 - fY1) / 2!) AndAlso _
                       y > fY - (moSettings.fAmplitude * Abs(fY2 - fY1) / 2!) Then
                    ' The band uses the absolute span, so it works whichever anchor is higher. A
                    ' click at y = 160 lies inside 120..180 and selects the whole wave. With
                    ' amplitude 0 the band is empty.
                    Return enuSelect.enuSelectAll
                End If
            End If
        End If

    End Function


    ''' <summary>
    ''' moSettings is created here and not reassigned anywhere else in the class, so every member
    ''' shares this one settings object.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        moSettings = New CDrawSettingsSineWave()
    End Sub

End Class
