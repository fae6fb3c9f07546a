' Draws and edits a reward/risk tool on a chart: two placed points, a ratio point projected beyond
' point 1 along the line from point 2, and horizontal lines at all three prices that run right to
' a reward end or to the plot edge. Draw computes and caches the ratio point, and DoSelection
' hit-tests against that cached point, so selection follows the last drawn state. A drag runs in
' three steps. MouseDown hit-tests, takes a snapshot and starts the drag; MouseMove changes the
' chosen part; MouseUp redraws with the XOR pen, rounds positions, draws again and raises
' GraphChange if anything changed. Positions are kept as chart x positions and prices, saved as
' dates through GetSettings, and restored by SetSettings or Initialize. Properties, tag and saved
' state all live in the one CDrawSettingsRewardRisk instance created in the constructor.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Registered as a COM class with fixed class and interface GUIDs, so those strings must stay the
''' same for existing COM clients.
''' </summary>
<Microsoft.VisualBasic.ComClass("77EB8381-F0A1-4A40-955D-33059B307B3E", "7C67D5D2-175D-4D2F-B76B-15A3D602881C")> Public Class CDrawRewardRisk
    Inherits CGraphBase

    ' Pointer to the picture
    Private moPCD As IOTPicture
    ''' <summary>
    ''' True once the graph has positions, either from the first left MouseDown or restored from
    ''' settings. While False, DoSelection reports Point2 and Initialize applies default settings.
    ''' </summary>
    Private mbRealLine As Boolean
    ''' <summary>
    ''' True during a drag that started on a hit. It gates MouseMove and MouseUp and switches Draw
    ''' and DrawSelection to the XOR pen.
    ''' </summary>
    Private mbMouseIn As Boolean
    ''' <summary>
    ''' Part being dragged, set at left MouseDown from DoSelection and reset to None in MouseUp.
    ''' </summary>
    Private mnSelect As enuSelect
    ''' <summary>
    ''' Point 1 and point 2. The x values are chart positions from ConvertDateToTBO and the y values
    ''' are prices.
    ''' </summary>
    Private mfX1 As Single
    Private mfX2 As Single
    Private mfY1 As Single
    Private mfY2 As Single
    ''' <summary>
    ''' Ratio point in user units. It is recomputed on each Draw and read by DoSelection and
    ''' MouseMove.
    ''' </summary>
    Private mfXR As Single
    Private mfYR As Single
    ''' <summary>
    ''' Snapshot taken at left MouseDown. MouseUp compares against it to decide whether to raise
    ''' GraphChange.
    ''' </summary>
    Private mfX1Orig As Single
    Private mfX2Orig As Single
    Private mfY1Orig As Single
    Private mfY2Orig As Single
    Private mfWidthOrig As Single
    Private mfRatioOrig As Single
    ''' <summary>
    ''' Last cursor position in user units, used as the base for the incremental moves in MouseMove.
    ''' </summary>
    Private mfX As Single
    Private mfY As Single
    ''' <summary>
    ''' Plot rectangle from the last Draw or MouseDown, reused by the two redraws in MouseUp.
    ''' </summary>
    Private mfOri_X As Single
    Private mfOri_Y As Single
    Private mfWidth As Single
    Private mfHeight As Single

    ' Pointer to the graph's settings
    Private moSettings As CDrawSettingsRewardRisk

    ' Enumeration of line's properties
    Enum enuRewardRiskProp
        ''' <summary>
        ''' Property id for the ratio, read and written through GetProperties and SetProperties.
        ''' </summary>
        enuRewardRiskPropRatio = 1
    End Enum

    ' Selection enumeration
    Private Enum enuSelect
        ''' <summary>
        ''' Parts DoSelection can report. None means no hit; All means one of the lines was hit,
        ''' which moves the whole graph.
        ''' </summary>
        enuSelectNone = 0
        enuSelectPoint1 = 1
        enuSelectPoint2 = 2
        enuSelectPointEnd = 3
        enuSelectRatioPoint = 4
        enuSelectWidth1 = 5
        enuSelectWidth2 = 6
        enuSelectAll = 7
    End Enum

    ''' <summary>
    ''' Builds a display name from a fixed prefix plus the data symbol when moDP is set. The
    ''' exception filter runs before the stack unwinds, so Marshal.GetExceptionPointers can still
    ''' read the exception record. Only exceptions for which FilterNativeException returns True are
    ''' logged here; the rest propagate to the caller. Every member below uses the same pattern.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Dim sName As String = "CDrawRewardRisk: "
                If Not moDP Is Nothing Then sName = sName & moDP.Symbol
                Name = sName
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Maps a property id shared with trend lines, generic graphs and CDrawEights onto the settings
    ''' object; unknown ids return 0. Date properties convert mfX1/mfX2 back to dates with the
    ''' stored timeframe and return Now when no data is attached. Price properties return the live
    ''' point values rather than the saved ones.
    ''' </summary>
    Public Overrides Function GetProperties(ByVal nPropId As Short) As Object
        Dim sNativeInfo As String = String.Empty
        Try
            Select Case nPropId
                Case enuTrendlineProp.enuLinePropStyle : GetProperties = moSettings.lLineStyle
                Case enuTrendlineProp.enuLinePropWidth : GetProperties = moSettings.lLineWidth
                Case enuTrendlineProp.enuLinePropColor : GetProperties = moSettings.lColor
                Case enuTrendlineProp.enuLinePropTag : GetProperties = moSettings.lTag
                Case enuTrendlineProp.enuLinePropDate1 : If Not moDP Is Nothing Then GetProperties = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression) Else GetProperties = Now
                Case enuTrendlineProp.enuLinePropDate2 : If Not moDP Is Nothing Then GetProperties = ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression) Else GetProperties = Now
                Case enuTrendlineProp.enuLinePropPrice1 : GetProperties = mfY1
                Case enuTrendlineProp.enuLinePropPrice2 : GetProperties = mfY2
                Case enuGraphProp.enuGraphPropChartZone : GetProperties = moSettings.nChartZone
                Case enuGraphProp.enuGraphPropDataPeriod : GetProperties = moSettings.nPeriod
                Case enuGraphProp.enuGraphPropDataCompression : GetProperties = moSettings.nCompression
                Case enuGraphProp.enuGraphTPExchange : GetProperties = moSettings.sTPExchange
                Case enuGraphProp.enuGraphPropShowAcrossAllTimeframes : GetProperties = moSettings.bShowAcrossTimeframes
                Case CDrawEights.enuEightsProp.enuEightsPropExtendLines : GetProperties = moSettings.bExtendLines
                Case CDrawEights.enuEightsProp.enuEightsPropPriceLabels : GetProperties = moSettings.bPriceLabels
                Case CDrawEights.enuEightsProp.enuEightsPropWidth : GetProperties = moSettings.fWidth
                Case enuRewardRiskProp.enuRewardRiskPropRatio : GetProperties = moSettings.fRatio
                ' Both scale-type enum values act as property ids and read the same nScaleType
                ' field.
                Case CDrawEights.enuScaleType.enuScaleTypeAbsValue, CDrawEights.enuScaleType.enuScaleTypePercentage
                    GetProperties = moSettings.nScaleType
                Case Else : GetProperties = 0
            End Select
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Writes the value into the matching setting or point, using late-bound conversion under
    ''' Option Strict Off. Date ids are ignored while moDP is Nothing, and unknown ids are ignored.
    ''' Only a change of the across-timeframes flag notifies the picture through GraphChange.
    ''' </summary>
    Public Overrides Sub SetProperties(ByVal nPropID As Short, ByVal Value As Object)
        Dim sNativeInfo As String = String.Empty
        Dim bChanged As Boolean
        Try
            Select Case nPropID
                Case enuTrendlineProp.enuLinePropStyle : moSettings.lLineStyle = Value
                Case enuTrendlineProp.enuLinePropWidth : moSettings.lLineWidth = Value
                Case enuTrendlineProp.enuLinePropColor : moSettings.lColor = Value
                Case enuTrendlineProp.enuLinePropTag : moSettings.lTag = Value
                ' Converts the date to a chart position with the stored period and compression,
                ' the reverse of the conversion in GetProperties.
                Case enuTrendlineProp.enuLinePropDate1 : If Not moDP Is Nothing Then mfX1 = ConvertDateToTBO(Value, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                Case enuTrendlineProp.enuLinePropDate2 : If Not moDP Is Nothing Then mfX2 = ConvertDateToTBO(Value, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                Case enuTrendlineProp.enuLinePropPrice1 : mfY1 = Value
                Case enuTrendlineProp.enuLinePropPrice2 : mfY2 = Value
                Case enuGraphProp.enuGraphPropChartZone : moSettings.nChartZone = Value
                Case enuGraphProp.enuGraphPropDataPeriod : moSettings.nPeriod = Value
                Case enuGraphProp.enuGraphPropDataCompression : moSettings.nCompression = Value
                Case enuGraphProp.enuGraphTPExchange : moSettings.sTPExchange = Value
                Case enuGraphProp.enuGraphPropShowAcrossAllTimeframes
                    moSettings.bShowAcrossTimeframes = Value
                    bChanged = True
                Case CDrawEights.enuEightsProp.enuEightsPropExtendLines : moSettings.bExtendLines = Value
                Case CDrawEights.enuEightsProp.enuEightsPropPriceLabels : moSettings.bPriceLabels = Value
                Case CDrawEights.enuEightsProp.enuEightsPropWidth : moSettings.fWidth = Value
                Case enuRewardRiskProp.enuRewardRiskPropRatio : moSettings.fRatio = Value
                Case CDrawEights.enuScaleType.enuScaleTypeAbsValue, CDrawEights.enuScaleType.enuScaleTypePercentage
                    moSettings.nScaleType = Value
            End Select
            If bChanged And Not moPCD Is Nothing Then moPCD.GraphChange(Me)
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

    ''' <summary>
    ''' The graph type comes from the settings object rather than being fixed in this class.
    ''' </summary>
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

    ''' <summary>
    ''' Backing field for Selected. It also makes IsEmpty report False while the graph is selected.
    ''' </summary>
    Private mbSelected As Boolean
    Public Overrides Property Selected() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Reports the selection state last set through the setter.
                Selected = mbSelected
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' Selection marks are redrawn only when the state actually flips, so setting the same
            ' value twice draws nothing.
            Dim bSelChange As Boolean
            bSelChange = (mbSelected <> Value)
            mbSelected = Value
            If bSelChange Then DrawSelection()
        End Set
    End Property

    ''' <summary>
    ''' Serializes the graph and returns Nothing for an empty graph. Dates are refreshed from
    ''' mfX1/mfX2 only when the attached data uses the same period and compression as the stored
    ''' settings; otherwise the previously stored dates are kept. Prices are refreshed whenever data
    ''' is attached.
    ''' </summary>
    Public Overrides Function GetSettings() As Byte()
        Dim sNativeInfo As String = String.Empty
        Try
            If IsEmpty Then GetSettings = Nothing : Exit Function
            If Not (moDP Is Nothing) Then
                If (moDP.Periodicity = moSettings.nPeriod) AndAlso (moDP.Compression = moSettings.nCompression) Then
                    moSettings.dX1 = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    moSettings.dX2 = ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                End If
                moSettings.fY1 = mfY1
                moSettings.fY2 = mfY2
            End If
            ' CByte(True) yields 255 and CByte(False) yields 0. SetSettings reads any nonzero byte
            ' back as True.
            moSettings.nRealLine = CByte(mbRealLine)
            GetSettings = moSettings.WriteToBinary
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Loads all settings from the byte array. It then restores point positions only when the graph
    ''' was placed, data is attached and both stored dates differ from Date.FromOADate(0). While
    ''' moDP is still Nothing the positions are left for Initialize to convert.
    ''' </summary>
    Public Overrides Sub SetSettings(ByVal Value() As Byte)
        Dim sNativeInfo As String = String.Empty
        Try
            moSettings.LoadFromBinary(Value)
            mbRealLine = moSettings.nRealLine
            If mbRealLine And (Not (moDP Is Nothing)) And (moSettings.dX1 <> Date.FromOADate(0)) And (moSettings.dX2 <> Date.FromOADate(0)) Then
                mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                mfY1 = moSettings.fY1
                mfY2 = moSettings.fY2
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' True only when data is attached, the graph is not selected, and either x position is zero or
    ''' negative or both points coincide. And binds tighter than Or, so the last two comparisons
    ''' form one term. Example: X1=5, X2=5, Y1=Y2=10 gives True; X1=5, X2=6 with equal prices gives
    ''' False. With no data attached it is always False.
    ''' </summary>
    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                IsEmpty = (Not moDP Is Nothing And Not mbSelected And (mfX1 <= 0 Or mfX2 <= 0 Or mfX1 = mfX2 And mfY1 = mfY2))
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Attaches the picture and the data. For a graph not yet placed, it copies style defaults
    ''' stored by the picture, or only the palette line colour when none are stored. It also records
    ''' the data's period, compression and exchange as the graph's own timeframe. For a graph loaded
    ''' from settings, it converts the stored dates to positions. If either date equals
    ''' Date.FromOADate(0), the graph is treated as unplaced, so the next left MouseDown creates it
    ''' again.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal oPicture As IOTPicture, _
                                    ByVal oGraphManager As IOTGraphManager, _
                                    ByVal oDP As COTDPBase)
        Dim sNativeInfo As String = String.Empty
        Dim Settings As Object
        Try
            moDP = oDP
            moPCD = oPicture
            ' Without data no date can be converted, so the picture reference is kept but the
            ' settings stay as they are.
            If moDP Is Nothing Then Exit Sub
            If Not mbRealLine Then
                If moPCD.GetDefaultSettings(enuGraphType.enuGraphTypeRewardRisk, Settings) Then
                    Call SetDefaultSettings(Settings)
                Else
                    moSettings.lColor = moPCD.Palette(enuPCDPalette.enuPalGraphLine)
                End If
                moSettings.nPeriod = moDP.Periodicity
                moSettings.nCompression = moDP.Compression
                moSettings.sTPExchange = moDP.TradePeriodPC.Exchange
            Else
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
    ''' Dropping both references makes Delete, Draw and the mouse handlers exit at their Nothing
    ''' checks until Initialize runs again.
    ''' </summary>
    Public Overrides Sub Terminate()
        Dim sNativeInfo As String = String.Empty
        Try
            moDP = Nothing
            moPCD = Nothing
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reports whether the point hits the graph. Handles are not tested (bBoxes is False), so only
    ''' the horizontal lines and the diagonal count. A graph not yet placed reports a hit, because
    ''' DoSelection returns Point2 for it.
    ''' </summary>
    Public Overrides Function Delete(ByVal fX As Single, _
                                     ByVal fY As Single, _
                                     ByVal fOri_X As Single, _
                                     ByVal fOri_Y As Single, _
                                     ByVal fWidth As Single, _
                                     ByVal fHeight As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function
            Dim nSelect As enuSelect
            nSelect = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight, False)
            Delete = (nSelect <> enuSelect.enuSelectNone)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Paints the graph in user coordinates by switching the picture to mlScale, then restores
    ''' scale 0 and the previous draw mode. It caches the plot rectangle for MouseUp and the ratio
    ''' point mfXR/mfYR for DoSelection and MouseMove. While a drag is active the XOR pen is used,
    ''' so drawing the same image a second time removes it.
    ''' </summary>
    Public Overrides Sub Draw(ByVal fOri_X As Single, _
                              ByVal fOri_Y As Single, _
                              ByVal fWidth As Single, _
                              ByVal fHeight As Single, _
                              ByVal nStartRec As Integer, _
                              ByVal nEndRec As Integer)
        Dim sNativeInfo As String = String.Empty
        Dim fRewardX As Single
        Dim fRX As Single, fRY As Single
        Dim fRiskRewardX As Single, fRiskRewardY As Single
        Try
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Sub
            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight
            ' Selection marks are painted before the equal-price exit, so a selected graph with
            ' equal prices still shows its handles.
            If mbSelected Then Call DrawSelection()
            ' With equal prices there is no vertical distance to project from, so CalcRatioPoint
            ' cannot place a ratio point.
            If mfY1 = mfY2 Then Exit Sub
            Dim lPreviousDrawMode As enuPCDDrawMode
            Dim lDrawMode As enuPCDDrawMode
            Dim fRXDev As Single
            Dim lGreen As Integer
            Dim lRed As Integer

            lPreviousDrawMode = moPCD.DrawMode ' Remember current draw mode
            moPCD.DrawScale = mlScale    ' Draw values using the specified scale
            lDrawMode = IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen)
            moPCD.ForeColor = moSettings.lColor
            moPCD.DrawMode = lDrawMode
            moPCD.LineStyle = moSettings.lLineStyle
            moPCD.LineWidth = moSettings.lLineWidth
            ' Right edge of the plot in user x units. It ends every horizontal line when lines are
            ' extended and caps them otherwise.
            fRXDev = moPCD.XDevToUser(fOri_X + fWidth, mlScale)
            lGreen = RGB(0, 255, 0)
            lRed = RGB(255, 0, 0)
            ' Projects the ratio point beyond point 1 along the line from point 2, R = P1 + (P1 -
            ' P2) * fRatio, in device space. Example: P2=(100,200), P1=(150,150) and fRatio=2 give
            ' R=(250,50) before conversion back to user units.
            CalcRatioPoint(mfX2, mfY2, mfX1, mfY1, moSettings.fRatio, False, mfXR, mfYR)
            ' Without extension, lines end fWidth past the rightmost of R, P1 and P2, capped at
            ' the plot edge. Example: XR=120, X1=100, X2=90, fWidth=10 and an edge of 200 give
            ' 130; with an edge of 125 they give 125.
            fRewardX = IIf(moSettings.bExtendLines, fRXDev, Math.Min(Math.Max(mfXR, Math.Max(mfX1, mfX2)) + moSettings.fWidth, fRXDev))
            ' Diagonal from point 2 through point 1 to the ratio point, always solid whatever line
            ' style is configured.
            Call MyBase.DrawTrendLine(enuGraphType.enuGraphTypeSegment, moPCD, fOri_X, fOri_Y, fWidth, fHeight, mfX2, mfY2, mfXR, mfYR, enuLineStyle.enuLineStyleSolid, moSettings.lColor)
            ' Point 2's price line is red and the ratio price line is green, while point 1's line
            ' uses the configured colour.
            moPCD.Line(0, mfX2, mfY2, fRewardX, mfY2, lRed)
            If moSettings.bPriceLabels Then
                ' With nScaleType 12, the point 2 and ratio labels show their distance from the
                ' point 1 price as a percentage of that price; otherwise they show the price
                ' itself. Example: Y1=100 and Y2=95 show 5%, and YR=110 shows 10%. The point 2
                ' label is skipped when Y1 is 0.
                If moSettings.nScaleType = 12 Then
                    If mfY1 <> 0 Then DrawLabel(FormatPrice(Math.Abs(mfY2 - mfY1) / mfY1 * 100) & "%", mfX2, mfY2)
                Else
                    DrawLabel(FormatPrice(mfY2), mfX2, mfY2)
                End If
            End If
            moPCD.Line(0, mfX1, mfY1, fRewardX, mfY1, moSettings.lColor)
            If moSettings.bPriceLabels Then DrawLabel(FormatPrice(mfY1), mfX1, mfY1)
            moPCD.Line(0, mfXR, mfYR, fRewardX, mfYR, lGreen)
            If moSettings.bPriceLabels Then
                If moSettings.nScaleType = 12 Then
                    DrawLabel(FormatPrice(Math.Abs(mfY1 - mfYR) / mfY1 * 100) & "%", mfXR, mfYR)
                Else
                    DrawLabel(FormatPrice(mfYR), mfXR, mfYR)
                End If
            End If
            ' Ratio -0.5 gives the midpoint between the two points, where the risk label 1 goes.
            ' fRatio/2 gives the midpoint between point 1 and the ratio point, where the ratio
            ' value is written.
            CalcRatioPoint(mfX2, mfY2, mfX1, mfY1, -0.5, False, fRiskRewardX, fRiskRewardY)
            DrawLabel("1", fRiskRewardX, fRiskRewardY)
            CalcRatioPoint(mfX2, mfY2, mfX1, mfY1, moSettings.fRatio / 2, False, fRX, fRY)
            DrawLabel(Format(moSettings.fRatio), fRX, fRY)
            moPCD.DrawScale = 0          ' Draw values using the user scale
            moPCD.DrawMode = lPreviousDrawMode ' Restore the current draw mode
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a drag, first finishing any drag still marked active through MouseUp. The hit part is
    ''' chosen with handles enabled. On a left-button press the points, width and ratio are copied
    ''' for MouseUp's change test. The press position is kept in user units as the base for
    ''' incremental moves. For any button, the return value and Selected both follow whether
    ''' something was hit.
    ''' </summary>
    Public Overrides Function MouseDown(ByVal nButton As enuMouseButtons, _
                                        ByVal nShift As enuKeyMasks, _
                                        ByVal fX As Single, _
                                        ByVal fY As Single, _
                                        ByVal fOri_X As Single, _
                                        ByVal fOri_Y As Single, _
                                        ByVal fWidth As Single, _
                                        ByVal fHeight As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            ' The plot rectangle is cached before the Nothing check, so MouseUp's redraw uses the
            ' latest geometry.
            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function
            If mbMouseIn Then Call MouseUp(nButton, nShift, fX, fY, fOri_X, fOri_Y, fWidth, fHeight) : mbMouseIn = False
            Dim nSelect As enuSelect
            nSelect = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight, True)
            ' This is a bitwise test, so a press that includes the left button along with others
            ' still counts.
            If nButton And enuMouseButtons.enuLeftButton Then
                ' Remember original settings
                mfX1Orig = mfX1
                mfX2Orig = mfX2
                mfY1Orig = mfY1
                mfY2Orig = mfY2
                mfWidthOrig = moSettings.fWidth
                mfRatioOrig = moSettings.fRatio
                ' Remember selected point
                mnSelect = nSelect
                ' Only a hit starts a drag, so presses on empty space leave MouseMove and MouseUp
                ' inactive.
                mbMouseIn = (mnSelect <> enuSelect.enuSelectNone)
                ' Remember original point
                mfX = moPCD.XDevToUser(fX, mlScale)
                mfY = moPCD.YDevToUser(fY, mlScale)
                ' Create the trend line will be done using the mouse
                If Not mbRealLine Then
                    ' On the first press the graph is created with both points at the click.
                    ' DoSelection returned Point2 for the unplaced graph, so the drag then pulls
                    ' point 2 away from point 1.
                    mbRealLine = True
                    mfX1 = mfX
                    mfX2 = mfX
                    mfY1 = mfY
                    mfY2 = mfY
                End If
            End If

            MouseDown = (nSelect <> enuSelect.enuSelectNone)
            Selected = (nSelect <> enuSelect.enuSelectNone)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Applies one step of an active drag and returns True; without an active drag it returns
    ''' False. The cursor is converted to user units, with the price magnet used only when dragging
    ''' point 1 or point 2. mfX/mfY are updated at the end, so each step moves by the change since
    ''' the previous one.
    ''' </summary>
    Public Overrides Function MouseMove(ByVal nButton As enuMouseButtons, _
                                        ByVal nShift As enuKeyMasks, _
                                        ByVal fX As Single, _
                                        ByVal fY As Single, _
                                        ByVal fOri_X As Single, _
                                        ByVal fOri_Y As Single, _
                                        ByVal fWidth As Single, _
                                        ByVal fHeight As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Dim fX1 As Single, fY1 As Single
        Try
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function
            If Not mbMouseIn Then Exit Function
            MouseMove = True

            Dim bMagnet As Boolean

            bMagnet = moPCD.PriceMagnet And (mnSelect = enuSelect.enuSelectPoint1 Or mnSelect = enuSelect.enuSelectPoint2)
            moPCD.PointDevToUser(fX, fY, fX1, fY1, bMagnet, mlScale)
            moPCD.DrawScale = 0

            Select Case mnSelect
                Case enuSelect.enuSelectPoint1
                    mfX1 = fX1
                    mfY1 = fY1
                Case enuSelect.enuSelectPoint2
                    mfX2 = fX1
                    mfY2 = fY1
                Case enuSelect.enuSelectPointEnd
                    ' The reward width is measured from the ratio point when its price is above
                    ' point 2's, otherwise from point 2. A change needs the cursor more than 1
                    ' unit right of that base. Example: base 50 and cursor 58 give width 8; a
                    ' cursor at 50.5 leaves the width unchanged.
                    If mfYR > mfY2 Then ' Check which line ratio lies on
                        ' Check that deltaX would provide worthwhile change as width is snapped as integer value
                        If fX1 > mfXR + 1 Then moSettings.fWidth = fX1 - mfXR
                    Else
                        If fX1 > mfX2 + 1 Then moSettings.fWidth = fX1 - mfX2
                    End If
                Case enuSelect.enuSelectRatioPoint
                    ' if RiskReward is 0, then fX1 = fX2 and fY1 = fY2 thus fRatio = infinity
                    If mfY2 - mfY1 Then
                        ' The ratio changes only when the cursor is more than 1% below the lower
                        ' price or more than 1% above the higher one. Example: Y1=100 and Y2=90
                        ' need the cursor below 89.1 or above 101.
                        If (fY1 < (Math.Min(mfY1, mfY2) * (1 - 0.01))) Or (fY1 > (Math.Max(mfY1, mfY2) * (1 + 0.01))) Then
                            ' The ratio is the cursor's distance from point 1's price in units of
                            ' the point 1 to point 2 spacing. Example: Y1=100, Y2=90 and a cursor
                            ' at 130 give |(130-90)/10 - 1| = 3.
                            moSettings.fRatio = Math.Abs((fY1 - mfY2) / (mfY1 - mfY2) - 1)

                            'so ratio can only have accuracy to o.o5, this code rounds it to match snapping
                            Dim fRound1DP As Single
                            Dim fRound2DP As Single
                            Const fSNAPVALUE = 0.05

                            ' Snaps to a multiple of 0.05. When the one- and two-decimal roundings
                            ' are within 0.025, the one-decimal value is used; otherwise 0.05 is
                            ' added or subtracted toward the two-decimal value. Examples: 2.32
                            ' gives 2.3, 2.33 gives 2.35, and 2.37 gives 2.4 - 0.05 = 2.35.
                            fRound1DP = Math.Round(moSettings.fRatio, 1)
                            fRound2DP = Math.Round(moSettings.fRatio, 2)

                            If Math.Abs(fRound1DP - fRound2DP) < (fSNAPVALUE / 2) Then
                                moSettings.fRatio = fRound1DP
                            ElseIf fRound1DP < fRound2DP Then
                                moSettings.fRatio = fRound1DP + fSNAPVALUE
                            Else
                                moSettings.fRatio = fRound1DP - fSNAPVALUE
                            End If
                        End If
                    End If
                Case enuSelect.enuSelectAll
                    ' A whole-graph move shifts both points by the cursor change since the last
                    ' step. The ratio point follows on the next Draw because it is derived from
                    ' the two points.
                    mfX1 = mfX1 + (fX1 - mfX)
                    mfY1 = mfY1 + (fY1 - mfY)
                    mfX2 = mfX2 + (fX1 - mfX)
                    mfY2 = mfY2 + (fY1 - mfY)
            End Select

            mfX = fX1
            mfY = fY1
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Ends a drag. The first Draw still uses the XOR pen because mbMouseIn is True. Then, with the
    ''' drag cleared, the x positions and reward width are rounded to whole numbers and the graph is
    ''' drawn again with the copy pen.
    ''' </summary>
    Public Overrides Function MouseUp(ByVal nButton As enuMouseButtons, _
                                      ByVal nShift As enuKeyMasks, _
                                      ByVal fX As Single, _
                                      ByVal fY As Single, _
                                      ByVal fOri_X As Single, _
                                      ByVal fOri_Y As Single, _
                                      ByVal fWidth As Single, _
                                      ByVal fHeight As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function
            If Not mbMouseIn Then Exit Function

            Call Me.Draw(mfOri_X, _
                         mfOri_Y, _
                         mfWidth, _
                         mfHeight, 0, 0)

            mbMouseIn = False

            ' Rounding snaps the points onto whole x positions; prices stay unrounded. Example: X1
            ' = 12.6 becomes 13, and 12.5 becomes 12 under the default round-to-even rule.
            mfX1 = Math.Round(mfX1)
            mfX2 = Math.Round(mfX2)
            moSettings.fWidth = Math.Round(moSettings.fWidth)

            Call Me.Draw(mfOri_X, _
                         mfOri_Y, _
                         mfWidth, _
                         mfHeight, 0, 0)

            ' Changed the size
            mnSelect = enuSelect.enuSelectNone
            ' Only the positions, width and ratio are compared with the MouseDown snapshot, and
            ' GraphChange is raised only if one of them differs.
            If mfX1Orig <> mfX1 Or mfX2Orig <> mfX2 Or mfY1Orig <> mfY1 Or mfY2Orig <> mfY2 Or mfWidthOrig <> moSettings.fWidth Or mfRatioOrig <> moSettings.fRatio Then moPCD.GraphChange(Me)
            ' Returns True for every completed drag, whether anything changed or not.
            MouseUp = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Shows the shared trend-line settings dialog modally with a translated title, returns whether
    ''' the dialog reports a change, and disposes the dialog.
    ''' </summary>
    Public Overrides Function DoSettings(ByVal oParent As Object) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oSettings As frmTrendLineSet
            oSettings = New frmTrendLineSet()
            oSettings.Initialize(Me, moPCD)
            oSettings.Text = TL("Reward Risk Settings")
            oSettings.ShowDialog()
            DoSettings = oSettings.SettingsChanged
            oSettings.Dispose()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Decides whether the saved graph lies off the chart described by the date range and the
    ''' rectangle. It is outdated when either stored date is outside the range or the stored
    ''' compression is not positive. It is also outdated when both ends are outside the rectangle
    ''' and both prices are outside its vertical range while the timeframe matches. If a price is in
    ''' range but both ends lie off to the side, the graph is moved to the left edge with its x span
    ''' kept, and the new dates and prices are written into moSettings only.
    ''' </summary>
    Public Overrides Function IsOutdated(ByVal oDP As COTDPBase, _
                                         ByVal dMinX As DateTime, _
                                         ByVal dMaxX As DateTime, _
                                         ByVal fXLeft As Single, _
                                         ByVal fYBottom As Single, _
                                         ByVal fXRight As Single, _
                                         ByVal fYTop As Single) As Boolean
        Dim oNewBegin As TypePoint, oNewEnd As TypePoint
        Dim sNativeInfo As String = String.Empty
        Try
            Dim bInRectBegin As Boolean, bInRectEnd As Boolean
            Dim dTemp As Date

            ' Sanity checks
            If dMinX > dMaxX Then dTemp = dMinX : dMinX = dMaxX : dMaxX = dTemp

            Dim oBegin As TypePoint, oEnd As TypePoint
            Dim oMin As TypePoint
            ' Set default coordinates
            oMin.dX = Math.Min(fXLeft, fXRight)
            oMin.dY = Math.Min(fYTop, fYBottom)
            Dim oMax As TypePoint
            oMax.dX = Math.Max(fXLeft, fXRight)
            oMax.dY = Math.Max(fYTop, fYBottom)

            ' Check if the reward risk graph would be outside the chart
            With moSettings
                If .dX1 < dMinX Or .dX1 > dMaxX Or .dX2 < dMinX Or .dX2 > dMaxX Then IsOutdated = True : Exit Function
                If .nCompression <= 0 Then IsOutdated = True : Exit Function
                If .bShowAcrossTimeframes Then
                    ' Across timeframes, stored dates map through the data's own timeframe;
                    ' otherwise they map through the graph's stored period and compression.
                    oBegin.dX = oDP.ConvertDateToTBO(.dX1, oDP.Periodicity, oDP.Compression)
                    oBegin.dY = .fY1
                    oEnd.dX = oDP.ConvertDateToTBO(.dX2, oDP.Periodicity, oDP.Compression)
                    oEnd.dY = .fY2
                Else
                    oBegin.dX = oDP.ConvertDateToTBO(.dX1, .nPeriod, .nCompression)
                    oBegin.dY = .fY1
                    oEnd.dX = oDP.ConvertDateToTBO(.dX2, .nPeriod, .nCompression)
                    oEnd.dY = .fY2
                End If
                ' Check if that's completely outside
                bInRectBegin = PointInRect(oBegin, oMin, oMax, True)
                bInRectEnd = PointInRect(oEnd, oMin, oMax, True)
                If bInRectBegin Or bInRectEnd Then IsOutdated = False : Exit Function
                ' Check if the lines fall inside the left/right or upper/lower boundaries
                If (.fY1 < oMin.dY Or .fY1 > oMax.dY) And _
                    (.fY2 < oMin.dY Or .fY2 > oMax.dY) Then
                    ' When the graph's timeframe differs from the data's, a graph outside the
                    ' price range is still kept.
                    If moSettings.nPeriod <> oDP.Periodicity OrElse _
                        moSettings.nCompression <> oDP.Compression Then
                        IsOutdated = False
                        Exit Function
                    End If
                    IsOutdated = True
                    Exit Function
                End If
            End With

            ' If any of the vertical ends falls inside the graph, check if there was a shift in the dates...
            oNewBegin.dX = fXLeft
            ' Example: begin 10 and end 25 with fXLeft 100 move to 100 and 125.
            oNewEnd.dX = fXLeft + (oEnd.dX - oBegin.dX)
            With moSettings
                If .bShowAcrossTimeframes Then
                    .dX1 = oDP.ConvertTBOToDate(oNewBegin.dX, oDP.Periodicity, oDP.Compression)
                    .dX2 = oDP.ConvertTBOToDate(oNewEnd.dX, oDP.Periodicity, oDP.Compression)
                Else
                    .dX1 = oDP.ConvertTBOToDate(oNewBegin.dX, .nPeriod, .nCompression)
                    .dX2 = oDP.ConvertTBOToDate(oNewEnd.dX, .nPeriod, .nCompression)
                End If
                .fY1 = oBegin.dY
                .fY2 = oEnd.dY
            End With

            IsOutdated = False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ' Get default settings from datastream
    Private Sub SetDefaultSettings(ByRef abySettings() As Byte)
        ' Copies only style and display fields from the stored defaults. Positions, dates,
        ' timeframe, exchange and tag keep their current values.
        Dim oSettings As New CDrawSettingsRewardRisk
        oSettings.LoadFromBinary(abySettings)
        With moSettings
            .bExtendLines = oSettings.bExtendLines
            .bPriceLabels = oSettings.bPriceLabels
            .fWidth = oSettings.fWidth
            .lColor = oSettings.lColor
            .lLineStyle = oSettings.lLineStyle
            .lLineWidth = oSettings.lLineWidth
            .fRatio = oSettings.fRatio
            .nScaleType = oSettings.nScaleType
            .bShowAcrossTimeframes = oSettings.bShowAcrossTimeframes
        End With
    End Sub

    ' Draw selected trendline
    Private Sub DrawSelection()
        ' Paints marks spanning plus or minus 3 device units around the ratio point, point 1,
        ' point 2 and, when lines are not extended, the reward end on point 1's row. These are the
        ' spots DoSelection tests. The ratio point is recomputed here in device units instead of
        ' being read from mfXR/mfYR. Line style and width are forced to solid and 1, then restored
        ' together with the draw mode.
        Dim fXDev1 As Single, fYDev1 As Single
        Dim fXDev2 As Single, fYDev2 As Single
        Dim lPreviousDrawMode As enuPCDDrawMode
        Dim nLineStyle As Short
        Dim nLineWidth As Short
        Dim fXDevRise As Single, fYDevRise As Single
        Dim fXDevReward As Single
        Dim lColor As Integer

        fXDev1 = moPCD.XUserToDev(mfX1, mlScale)
        fYDev1 = moPCD.YUserToDev(mfY1, mlScale)
        fXDev2 = moPCD.XUserToDev(mfX2, mlScale)
        fYDev2 = moPCD.YUserToDev(mfY2, mlScale)

        lPreviousDrawMode = moPCD.DrawMode ' Remember current draw mode
        nLineStyle = moPCD.LineStyle
        nLineWidth = moPCD.LineWidth
        moPCD.DrawMode = IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen)
        moPCD.LineStyle = enuLineStyle.enuLineStyleSolid
        moPCD.LineWidth = 1
        moPCD.ForeColor = moSettings.lColor
        moPCD.DrawScale = 0

        CalcRatioPoint(mfX2, mfY2, mfX1, mfY1, moSettings.fRatio, True, fXDevRise, fYDevRise)
        ' The reward end is fWidth past the rightmost of the ratio point and both points,
        ' converted back to device units. With extended lines no end mark is drawn.
        If Not moSettings.bExtendLines Then fXDevReward = moPCD.XUserToDev(Math.Max(moPCD.XDevToUser(fXDevRise, mlScale), Math.Max(mfX1, mfX2)) + moSettings.fWidth, mlScale)

        ' The mark colour is computed from the picture's background colour.
        lColor = HighLightColor(moPCD.BackColor)
        moPCD.Line(22, fXDevRise - 3, fYDevRise - 3, fXDevRise + 3, fYDevRise + 3, lColor)
        moPCD.Line(22, fXDev1 - 3, fYDev1 - 3, fXDev1 + 3, fYDev1 + 3, lColor)
        moPCD.Line(22, fXDev2 - 3, fYDev2 - 3, fXDev2 + 3, fYDev2 + 3, lColor)

        If Not moSettings.bExtendLines Then moPCD.Line(22, fXDevReward - 3, fYDev1 - 3, fXDevReward + 3, fYDev1 + 3, lColor)

        moPCD.LineStyle = nLineStyle
        moPCD.LineWidth = nLineWidth

        moPCD.DrawMode = lPreviousDrawMode ' Restore the current draw mode
    End Sub

    ' Check if the point is over a trend line or a representative
    Private Function DoSelection(ByVal x As Single, _
                                 ByVal y As Single, _
                                 ByVal fOri_X As Single, _
                                 ByVal fOri_Y As Single, _
                                 ByVal fWidth As Single, _
                                 ByVal fHeight As Single, _
                                 Optional ByRef bBoxes As Boolean = True) As enuSelect
        ' Returns the first part hit. Handles are tested within 3 device units in the order ratio
        ' point, point 1, reward end, point 2; then the lines are tested within 4 units, and any
        ' line hit returns enuSelectAll. An unplaced graph always returns Point2. The ratio handle
        ' and the reward end use mfXR/mfYR from the last Draw.
        DoSelection = enuSelect.enuSelectNone
        If Not mbRealLine Then DoSelection = enuSelect.enuSelectPoint2 : Exit Function

        Dim fX1Dev As Single, fYDev1 As Single
        Dim fX2Dev As Single, fYDev2 As Single
        Dim fXDevRise As Single, fYDevRise As Single
        Dim fXDevReward As Single
        Dim fWidthX As Single
        Dim bRiseAxisIsOnLeftPoint As Boolean 'if the vertical riseline lies on the left or right hand side

        fWidthX = moPCD.XDevToUser(fOri_X + fWidth, mlScale)

        ' Determine the rise vertical axis value
        fXDevRise = moPCD.XUserToDev(mfXR, mlScale)
        fYDevRise = moPCD.YUserToDev(mfYR, mlScale)
        ' Check the ratio point
        If bBoxes Then
            ' Both axes must be within 3 device units, which makes a 7-by-7 square around the
            ' handle.
            If Math.Abs(x - fXDevRise) <= 3 And Math.Abs(y - fYDevRise) <= 3 Then
                DoSelection = enuSelect.enuSelectRatioPoint
                Exit Function
            End If
        End If

        ' Calculate the X,Y deviations of trend lines' ends
        fX1Dev = moPCD.XUserToDev(mfX1, mlScale)
        fYDev1 = moPCD.YUserToDev(mfY1, mlScale)
        ' Check the first point
        If bBoxes Then
            If Math.Abs(x - fX1Dev) <= 3 And Math.Abs(y - fYDev1) <= 3 Then
                DoSelection = enuSelect.enuSelectPoint1
                Exit Function
            End If
        End If

        ' Calculate the X,Y deviation for reward line
        If moSettings.bExtendLines Then
            ' Converting the plot edge to user units and back yields the right edge in device
            ' units.
            fXDevReward = moPCD.XUserToDev(fWidthX, mlScale)
        Else
            fXDevReward = moPCD.XUserToDev(Math.Max(mfXR, Math.Max(mfX1, mfX2)) + moSettings.fWidth, mlScale)
        End If

        ' Check the end point
        If bBoxes Then
            ' The reward-end handle sits on point 1's row, matching the mark DrawSelection paints.
            If Math.Abs(x - fXDevReward) <= 3 And Math.Abs(y - fYDev1) <= 3 Then
                DoSelection = enuSelect.enuSelectPointEnd
                Exit Function
            End If
        End If

        'Determine the starting point of the reward risk line
        fX2Dev = moPCD.XUserToDev(mfX2, mlScale)
        fYDev2 = moPCD.YUserToDev(mfY2, mlScale)
        ' Check the second point
        If bBoxes Then
            If Math.Abs(x - fX2Dev) <= 3 And Math.Abs(y - fYDev2) <= 3 Then
                DoSelection = enuSelect.enuSelectPoint2
                Exit Function
            End If
        End If

        ' If trendline is over xaxis the check not necessary
        If Math.Abs(mfY2 - mfY1) = 0 Then
            ' With equal prices the lines collapse, so no line test is made and the result stays
            ' None.
            Exit Function
        End If

        ' Picks which point the diagonal test ends at, from how the ratio price and the two prices
        ' are ordered. Example: YR=110, Y1=100 and Y2=95 give False, so the diagonal is tested
        ' from the ratio point to point 2.
        If mfYR > mfY1 Then
            bRiseAxisIsOnLeftPoint = TIIf(mfY1 < mfY2, True, False)
        Else
            bRiseAxisIsOnLeftPoint = TIIf(mfY1 > mfY2, True, False)
        End If

        'check to see if have selected the original line
        If PointOnSegment(x, y, fX1Dev, fYDev1, fXDevReward, fYDev1, 4) Then
            ' Each line test, covering point 1's price line, point 2's price line, the ratio price
            ' line and the diagonal, jumps to setall on a hit, so any line selects the whole
            ' graph.
            GoTo setall
        End If

        'check to see if have selected the original line
        If PointOnSegment(x, y, fX2Dev, fYDev2, fXDevReward, fYDev2, 4) Then
            GoTo setall
        End If

        'check to see if have selected the ratio line
        If PointOnSegment(x, y, fXDevRise, fYDevRise, fXDevReward, fYDevRise, 4) Then
            GoTo setall
        End If
        'check to see if have selected the second line
        If PointOnSegment(x, y, fXDevRise, fYDevRise, TIIf(bRiseAxisIsOnLeftPoint, fX1Dev, fX2Dev), TIIf(bRiseAxisIsOnLeftPoint, fYDev1, fYDev2), 4) Then
            GoTo setall
        End If

        Exit Function

setall:
        DoSelection = enuSelect.enuSelectAll
    End Function

    'Calculate point along a line that is given ratio from second onte
    Private Sub CalcRatioPoint(ByVal fXPoint1 As Single, ByVal fYPoint1 As Single, _
                               ByVal fXPoint2 As Single, ByVal fYPoint2 As Single, _
                               ByVal fRatio As Single, ByVal bDevScale As Boolean, _
                               ByRef fX As Single, ByRef fY As Single)

        ' Works in device units, so the projection follows the drawn slope. The result is the
        ' second point plus ratio times (second point - first point), converted to user units
        ' unless bDevScale is set.
        Dim fDeltaX As Double, fDeltaY As Double
        Dim fXDev1 As Single, fYDev1 As Single, fXDev2 As Single, fYDev2 As Single

        'Calculate the difference in reference to the first line and point
        moPCD.PointUserToDev(fXPoint1, fYPoint1, fXDev1, fYDev1, False, mlScale)
        moPCD.PointUserToDev(fXPoint2, fYPoint2, fXDev2, fYDev2, False, mlScale)
        fDeltaX = fXDev2 - fXDev1
        fDeltaY = fYDev2 - fYDev1

        ' Exits before the conversion below, so (0,0) comes back unconverted even when user units
        ' were requested.
        If fDeltaY = 0 Then fX = 0 : fY = 0 : Exit Sub 'check that there is a line to calcultae a ratio from

        If (fXDev1 < fXDev2) Then 'if starting on left side of graph
            ' Example: first point (100,200), second point (150,150) and ratio 0.5 give y = 150 +
            ' (-50 * 0.5) = 125 and x = 150 + 50 * (125 - 150) / -50 = 175.
            fY = fYDev2 + ((fYDev2 - fYDev1) * fRatio) 'calculate ratio from start point of trendline
            fX = fXDev2 + (fDeltaX * (fY - fYDev2) / fDeltaY)
        Else 'if starting on right side of graph
            fY = fYDev2 + ((fYDev2 - fYDev1) * fRatio) 'calculate ratio from start point of trendline
            fX = fXDev2 + (fDeltaX * (fY - fYDev2) / fDeltaY)
        End If

        If Not bDevScale Then 'if want the values converted to the scale
            fX = moPCD.XDevToUser(fX, mlScale)
            fY = moPCD.YDevToUser(fY, mlScale)
        End If
    End Sub

    ''' <summary>
    ''' Writes a label beside a user-space point. The label is shifted left by the user-space size
    ''' of 2 device units of x, and shifted by 2 device units of y whose sign flips with whether X1
    ''' &lt; X2. It is drawn at device coordinates with left-top alignment. The caller's draw scale
    ''' is saved and restored, so Draw can call this in the middle of painting.
    ''' </summary>
    Private Sub DrawLabel(ByVal sLabel As String, _
        ByVal fX As Single, _
        ByVal fY As Single)

        Dim fnewX As Single, fNewY As Single
        Dim lYOffset As Single
        Dim lXOffset As Single
        Dim lOldDrawScale As Integer

        ' Offsets are measured as the user-space size of 2 device units, so the gap stays the same
        ' on screen.
        lXOffset = Math.Abs(moPCD.XDevToUser(2, mlScale) - moPCD.XDevToUser(0, mlScale))
        lYOffset = Math.Abs(moPCD.YDevToUser(2, mlScale) - moPCD.YDevToUser(0, mlScale))
        lYOffset = Math.Abs(lYOffset) * IIf(mfX1 < mfX2, -1, 1)

        lOldDrawScale = moPCD.DrawScale
        moPCD.DrawScale = 0
        fnewX = moPCD.XUserToDev(fX - lXOffset, mlScale)
        fNewY = moPCD.YUserToDev(fY + lYOffset, mlScale)

        moPCD.Text(sLabel, fnewX, fNewY, 0, 0, Nothing, Nothing, enuTextFormat.enuTextFormatLeftTop)
        moPCD.DrawScale = lOldDrawScale
    End Sub

    ''' <summary>
    ''' Chooses decimals from the lower of the two point prices, not from fPrice. Below 3 gives four
    ''' decimals, below 10 gives three, and anything else gives two. Example: prices 2.5 and 4
    ''' format 3.14159 as 3.1416. The same rule applies to percentage values.
    ''' </summary>
    Private Function FormatPrice(ByVal fPrice As Single) As String
        Dim fMinorPrice As Single
        Dim fDecPlaces As String
        'determine the minor price
        fMinorPrice = Math.Min(mfY1, mfY2)
        'check the number of places presently showing in scale
        If fMinorPrice < 3 Then
            fDecPlaces = "0.0000"
        ElseIf fMinorPrice < 10 Then
            fDecPlaces = "0.000"
        Else : fDecPlaces = "0.00"
        End If
        'format the price to be likee the scale
        FormatPrice = Format$(fPrice, fDecPlaces)
    End Function

    ''' <summary>
    ''' Creates the settings object that every member reads. Only this constructor assigns
    ''' moSettings.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        moSettings = New CDrawSettingsRewardRisk()
    End Sub

End Class
