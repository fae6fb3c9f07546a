' Draws and edits a study of evenly spaced horizontal levels between two chart points, either as
' an eighths study or, by subtype, as a Fibonacci retracement that keeps only some levels.
' Initialize stores the picture (moPCD) and data provider (moDP), and Draw and the mouse handlers
' do nothing until both are set. MouseDown, MouseMove and MouseUp create and drag the points, and
' DoSelection is the hit test they share with Delete. The live points sit in mfX1/mfY1/mfX2/mfY2
' as TBO and price values, while moSettings holds style, alert data and the date form of the
' points; GetSettings and SetSettings convert between the two and serialize moSettings. IsOutdated
' checks the saved dates against a visible window and may shift them.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Exposed to COM through the ComClass attribute; the two GUIDs fix the class and interface
''' identity that COM clients bind to, so they must stay unchanged.
''' </summary>
<ComClass("DA1AEC12-F32B-45B1-BD19-0288D1AADB42", "8988CF57-0D7E-4A29-8E68-7FF17CDBAAC9")>
Public Class CDrawEights
    Inherits CGraphBase

#Region "Local copies of common data"
    ''' <summary>
    ''' Drawing surface given to Initialize; every coordinate conversion, line, text and texture
    ''' call goes through it.
    ''' </summary>
    Private moPCD As IOTPicture

#End Region

#Region "State variables"
    ''' <summary>
    ''' Handle of the alert icon texture, passed ByRef to InitTexture in Draw each time the icon is
    ''' drawn.
    ''' </summary>
    Private mlAlertTexture As Integer

#End Region

#Region "Local state Variables"
    ''' <summary>
    ''' True once the line has been placed; until then DoSelection reports point 2, and the first
    ''' left click collapses both points onto the click.
    ''' </summary>
    Private mbRealLine As Boolean
    ''' <summary>
    ''' True while a drag is in progress; switches drawing to the XOR pen and gates MouseMove and
    ''' MouseUp.
    ''' </summary>
    Private mbMouseIn As Boolean
    ''' <summary>
    ''' Part grabbed by the current drag, chosen in MouseDown and used by MouseMove to decide which
    ''' values move.
    ''' </summary>
    Private mnSelect As enuSelect
    ''' <summary>
    ''' Selection flag behind the Selected property; while set, IsEmpty skips its point tests and
    ''' Draw shows the handles.
    ''' </summary>
    Private mbSelected As Boolean

#End Region

#Region "Points for the line"
    ''' <summary>
    ''' Endpoint X values are in the TBO units of moDP (converted with ConvertDateToTBO), and Y
    ''' values are prices; point 1 is (mfX1, mfY1).
    ''' </summary>
    Private mfX1 As Single
    Private mfX2 As Single
    Private mfY1 As Single
    Private mfY2 As Single

#End Region

#Region "Work points"
    ''' <summary>
    ''' Snapshot taken at left MouseDown; MouseUp compares against it to decide whether the line
    ''' changed and the host must be told.
    ''' </summary>
    Private mfX1Orig As Single
    Private mfX2Orig As Single
    Private mfY1Orig As Single
    Private mfY2Orig As Single
    Private mfWidthOrig As Single
    ''' <summary>
    ''' Last mouse position in user units; MouseMove applies each move as a delta from here and then
    ''' advances it, so deltas add up step by step.
    ''' </summary>
    Private mfX As Single
    Private mfY As Single

#End Region

    ''' <summary>
    ''' Property ids for GetProperties and SetProperties; all enums share one Select Case there, so
    ''' an id equal to one in another enum would be taken by whichever Case comes first.
    ''' </summary>
    Public Enum enuEightsProp
        enuEightsPropDivideBy = 50
        enuEightsPropExtendLines = 51
        enuEightsPropPriceLabels = 52
        enuEightsPropWidth = 53
        enuEightsPropAlertLine = 54
        enuEightsPropAlertAutoCalc = 55
        enuEightsPropAlertAbove = 56
        enuEightsPropSubtype = 57
    End Enum

    ''' <summary>
    ''' Scale type values, which also serve directly as property ids in GetProperties and
    ''' SetProperties.
    ''' </summary>
    Public Enum enuScaleType
        enuScaleTypeAbsValue = 11
        enuScaleTypePercentage = 12
    End Enum

    ''' <summary>
    ''' What a click grabbed: an endpoint, the end of the extension at point 1's or point 2's level,
    ''' or the whole figure.
    ''' </summary>
    Private Enum enuSelect
        enuSelectNone = 0
        enuSelectPoint1
        enuSelectPoint2
        enuSelectWidth1
        enuSelectWidth2
        enuSelectAll
    End Enum

#Region "Original box component for original box"
    ''' <summary>
    ''' Viewport from the latest Draw or MouseDown, kept so MouseUp can redraw without being given
    ''' the viewport again.
    ''' </summary>
    Private mfOri_X As Single
    Private mfOri_Y As Single
    Private mfWidth As Single
    Private mfHeight As Single

#End Region

    ''' <summary>
    ''' Persisted style, alert and position data; created in New so its fields exist before
    ''' Initialize runs.
    ''' </summary>
    Private moSettings As CDrawSettingsEights

    '*********************************************************************************
    ' _CDrawEights Members
    '*********************************************************************************
    Public Overrides ReadOnly Property Name() As String
        Get
            ' The caption is the class name, followed by the data symbol once a data provider is
            ' attached.
            Dim sNativeExceptionInfo As String = String.Empty
            Try
                Dim sCaption As String

                sCaption = "CDrawEights: "
                If moDP IsNot Nothing Then
                    sCaption = sCaption & moDP.Symbol
                End If
                Return sCaption

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the value for a property id straight from moSettings or the live points; ids that
    ''' match no Case return Nothing.
    ''' </summary>
    Public Overrides Function GetProperties(ByVal nPropId As Short) As Object
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            Select Case nPropId
                Case enuTrendlineProp.enuLinePropStyle
                    Return moSettings.lLineStyle

                Case enuTrendlineProp.enuLinePropWidth
                    Return moSettings.lLineWidth

                Case enuTrendlineProp.enuLinePropColor
                    Return moSettings.lColor

                Case enuTrendlineProp.enuLinePropTag
                    Return moSettings.lTag

                Case enuTrendlineProp.enuLinePropDate1
                    If moDP IsNot Nothing Then
                        ' Date properties convert the live TBO X back to a date with the stored
                        ' period and compression; without a data provider the current time is
                        ' returned instead.
                        Return ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    End If
                    Return Now

                Case enuTrendlineProp.enuLinePropDate2
                    If moDP IsNot Nothing Then
                        Return ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    End If
                    Return Now

                Case enuTrendlineProp.enuLinePropPrice1
                    ' Prices come from the live points, not from moSettings, which is refreshed
                    ' only in GetSettings.
                    Return mfY1

                Case enuTrendlineProp.enuLinePropPrice2
                    Return mfY2

                Case enuEightsProp.enuEightsPropDivideBy
                    Return moSettings.nDivideBy

                Case enuEightsProp.enuEightsPropExtendLines
                    Return moSettings.bExtendLines

                Case enuEightsProp.enuEightsPropPriceLabels
                    Return moSettings.bPriceLabels

                Case enuEightsProp.enuEightsPropWidth
                    Return moSettings.fWidth

                Case enuGraphProp.enuGraphPropChartZone
                    Return moSettings.nChartZone

                Case enuGraphProp.enuGraphPropDataPeriod
                    Return moSettings.nPeriod

                Case enuGraphProp.enuGraphPropDataCompression
                    Return moSettings.nCompression

                Case enuGraphProp.enuGraphTPExchange
                    Return moSettings.sTPExchange

                Case enuGraphProp.enuGraphPropShowAcrossAllTimeframes
                    Return moSettings.bShowAcrossTimeframes

                Case enuTrendlineProp.enuLinePropAlert
                    Return moSettings.bAlert

                Case enuTrendlineProp.enuLinePropAlertEnabled
                    Return moSettings.bAlertEnabled

                Case enuEightsProp.enuEightsPropAlertLine
                    Return moSettings.nAlertLine

                Case enuEightsProp.enuEightsPropAlertAutoCalc
                    Return moSettings.bAutoCalcAlert

                Case enuEightsProp.enuEightsPropAlertAbove
                    Return moSettings.bAlertAbove

                Case enuEightsProp.enuEightsPropSubtype
                    Return moSettings.nSubType

                    '/ Changed to support backwards compatibility
                Case enuScaleType.enuScaleTypeAbsValue, enuScaleType.enuScaleTypePercentage
                    ' Both scale type ids read the same field.
                    Return moSettings.nScaleType

            End Select
            Return Nothing

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Stores a property through implicit conversion of Value to the field type; only a change to
    ''' the alert flag or a set of the across-timeframes flag makes the host redraw through
    ''' GraphChange.
    ''' </summary>
    Public Overrides Sub SetProperties(ByVal nPropID As Short, ByVal Value As Object)
        Dim sNativeExceptionInfo As String = String.Empty
        Dim bUpdate As Boolean

        Try
            Select Case nPropID
                Case enuTrendlineProp.enuLinePropStyle
                    moSettings.lLineStyle = Value

                Case enuTrendlineProp.enuLinePropWidth
                    moSettings.lLineWidth = Value

                Case enuTrendlineProp.enuLinePropColor
                    moSettings.lColor = Value

                Case enuTrendlineProp.enuLinePropTag
                    moSettings.lTag = Value

                Case enuTrendlineProp.enuLinePropDate1
                    If moDP IsNot Nothing Then
                        ' Without a data provider a date cannot be mapped to TBO units, so the
                        ' value is dropped.
                        mfX1 = ConvertDateToTBO(Value, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    End If

                Case enuTrendlineProp.enuLinePropDate2
                    If moDP IsNot Nothing Then
                        mfX2 = ConvertDateToTBO(Value, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    End If

                Case enuTrendlineProp.enuLinePropPrice1
                    mfY1 = Value

                Case enuTrendlineProp.enuLinePropPrice2
                    mfY2 = Value

                Case enuEightsProp.enuEightsPropDivideBy
                    moSettings.nDivideBy = Value

                Case enuEightsProp.enuEightsPropExtendLines
                    moSettings.bExtendLines = Value

                Case enuEightsProp.enuEightsPropPriceLabels
                    moSettings.bPriceLabels = Value

                Case enuEightsProp.enuEightsPropWidth
                    moSettings.fWidth = Value

                Case enuGraphProp.enuGraphPropChartZone
                    moSettings.nChartZone = Value

                Case enuGraphProp.enuGraphPropDataPeriod
                    moSettings.nPeriod = Value

                Case enuGraphProp.enuGraphPropDataCompression
                    moSettings.nCompression = Value

                Case enuGraphProp.enuGraphTPExchange
                    moSettings.sTPExchange = Value

                Case enuTrendlineProp.enuLinePropAlert
                    ' Compared before assigning, so setting the alert to its current value does
                    ' not notify the host.
                    bUpdate = (moSettings.bAlert <> CBool(Value))
                    moSettings.bAlert = Value

                Case enuTrendlineProp.enuLinePropAlertEnabled
                    moSettings.bAlertEnabled = Value

                Case enuEightsProp.enuEightsPropAlertLine
                    moSettings.nAlertLine = Value

                Case enuEightsProp.enuEightsPropAlertAutoCalc
                    moSettings.bAutoCalcAlert = Value

                Case enuEightsProp.enuEightsPropAlertAbove
                    moSettings.bAlertAbove = Value

                Case enuEightsProp.enuEightsPropSubtype
                    moSettings.nSubType = Value
                    ' When the new subtype equals the percentage scale type value, the divide-by
                    ' count is forced to 8.
                    If moSettings.nSubType = enuScaleType.enuScaleTypePercentage Then
                        moSettings.nDivideBy = 8
                    End If

                    '/ Changed to support backwards compatibility
                Case enuScaleType.enuScaleTypeAbsValue
                    moSettings.nScaleType = Value

                Case enuScaleType.enuScaleTypePercentage
                    moSettings.nScaleType = Value

                Case enuGraphProp.enuGraphPropShowAcrossAllTimeframes
                    moSettings.bShowAcrossTimeframes = Value
                    ' Changing this flag changes how dates map to TBO units, so the host is always
                    ' notified.
                    bUpdate = True

            End Select
            ' Runs only when a picture is attached; without one the new values are stored
            ' silently.
            If (bUpdate And moPCD IsNot Nothing) Then moPCD.GraphChange(Me)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub


    Public Overrides Function GetTag() As Object
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            ' The tag is kept in moSettings, so it is saved with the other settings.
            GetTag = moSettings.lTag

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

    End Function


    Public Overrides Sub SetTag(ByVal Value As Object)
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            moSettings.lTag = Value

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

    End Sub

    Public Overrides ReadOnly Property Type() As enuGraphType
        Get
            Dim sNativeExceptionInfo As String = String.Empty
            Try
                ' The graph type reported is the stored subtype, which is what separates the
                ' eighths study from the Fibonacci retracement.
                Return moSettings.nSubType

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Property Selected() As Boolean
        Get
            Dim sNativeExceptionInfo As String = String.Empty
            Try
                Return mbSelected

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
            End Try

        End Get
        Set(ByVal Value As Boolean)
            ' Handles are redrawn only on a real change, which keeps repeated sets from drawing
            ' them twice.
            Dim bChanged As Boolean = mbSelected <> Value
            mbSelected = Value
            If bChanged Then DrawSelection()
        End Set
    End Property

    ''' <summary>
    ''' Serializes moSettings after copying the live points into it; an empty study returns Nothing,
    ''' so nothing is saved for it.
    ''' </summary>
    Public Overrides Function GetSettings() As Byte()
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            If IsEmpty Then Return Nothing

            ' Dates are refreshed only when the data matches the period and compression the line
            ' was drawn on; otherwise the previously stored dates stay, so viewing another
            ' timeframe does not move the saved points.
            If moDP IsNot Nothing Then
                'If draw is within periodicity/compression, convert values to times
                If moDP.Periodicity = moSettings.nPeriod And moDP.Compression = moSettings.nCompression Then
                    moSettings.dX1 = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    moSettings.dX2 = ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                End If
                moSettings.fY1 = mfY1
                moSettings.fY2 = mfY2
            End If
            ' CByte(True) gives 255, and SetSettings reads any nonzero value back as True.
            moSettings.nRealLine = CByte(mbRealLine)
            GetSettings = moSettings.WriteToBinary()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function


    ''' <summary>
    ''' Loads moSettings and restores the live points only for a placed line with both dates set; a
    ''' zero OA date marks a date as unset, so such a line keeps its current points.
    ''' </summary>
    Public Overrides Sub SetSettings(ByVal Value As Byte())
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            moSettings.LoadFromBinary(Value)
            mbRealLine = moSettings.nRealLine
            If mbRealLine And moDP IsNot Nothing And moSettings.dX1 <> Date.FromOADate(0) And moSettings.dX2 <> Date.FromOADate(0) Then
                mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                mfY1 = moSettings.fY1
                mfY2 = moSettings.fY2
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Empty when divide-by is zero, or, with data attached and the line not selected, when an X is
    ''' zero or negative or both points coincide; for example X 5,5 and Y 10,10 is empty, while the
    ''' same points while selected are not.
    ''' </summary>
    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            Dim sNativeExceptionInfo As String = String.Empty
            Try
                Return (moSettings.nDivideBy = 0 Or
                    (moDP IsNot Nothing And Not mbSelected And (mfX1 <= 0 Or mfX2 <= 0 Or (mfX1 = mfX2 And mfY1 = mfY2))))

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Binds the study to its picture and data; a new line takes its defaults and records the
    ''' data's period, compression and exchange, while a loaded line turns its saved dates back into
    ''' TBO values.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager,
            ByVal oDP As COTDPBase)
        Dim sNativeExceptionInfo As String = String.Empty
        Dim abyDefaults() As Byte
        Dim vDefaults As Object

        Try
            moDP = oDP
            moPCD = oPicture

            ' The picture is stored even when no data is given, but no settings are touched in
            ' that case.
            If moDP Is Nothing Then Exit Sub

            If Not mbRealLine Then
                ' Host defaults for this subtype take priority; without them only the palette
                ' colour and extended lines are set, and the other fields keep their constructor
                ' values.
                If moPCD.GetDefaultSettings(moSettings.nSubType, vDefaults) Then
                    abyDefaults = vDefaults
                    SetDefaultSettings(abyDefaults)
                    vDefaults = abyDefaults
                Else
                    moSettings.lColor = moPCD.Palette(enuPCDPalette.enuPalGraphEights)
                    moSettings.bExtendLines = True
                End If
                ' Records the timeframe the line is drawn on, which GetSettings and IsOutdated
                ' later compare with the data.
                moSettings.nPeriod = oDP.Periodicity
                moSettings.nCompression = moDP.Compression
                moSettings.sTPExchange = moDP.TradePeriodPC.Exchange
            Else
                ' A loaded line with an unset date cannot be placed, so it is treated as not yet
                ' drawn and the next click starts a new one.
                If moSettings.dX1 <> Date.FromOADate(0) And moSettings.dX2 <> Date.FromOADate(0) Then
                    mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    mfY1 = moSettings.fY1
                    mfY2 = moSettings.fY2
                Else
                    mbRealLine = False
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reports whether the point hits the line, without changing anything; endpoint boxes are left
    ''' out of the test, but the width handles and level lines still count, and a line not yet
    ''' placed always reports a hit.
    ''' </summary>
    Public Overrides Function Delete(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single,
            ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function
            Delete = (DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight, False) <> enuSelect.enuSelectNone)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Renders the diagonal, the levels between the endpoints, optional price labels and the alert
    ''' icon; the viewport is cached first so MouseUp can redraw the same area.
    ''' </summary>
    Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single,
            ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim sNativeExceptionInfo As String = String.Empty
        Dim nwhiteColor As Integer
        Dim bAlert As Boolean
        Dim fEndX As Single
        Dim fAlertX As Single
        Dim fAlertY As Single

        Dim fStepY As Single
        Dim fDeltaX As Single
        Dim fDeltaY As Single
        Dim fNewY As Single
        Dim fNewX As Single
        Dim fNewEndX As Single
        Dim nLine As Short
        Dim lStart As Integer
        Dim lOldPCDDrawMode As enuPCDDrawMode
        Dim lDrawMode As enuPCDDrawMode

        Try
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Sub

            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight

            ' Handles are drawn before the flat-line exit, so a selected line with equal prices
            ' still shows its points.
            If mbSelected Then
                DrawSelection()
            End If
            ' A flat line or a zero divide-by would make the level step zero or divide by zero, so
            ' nothing more is drawn.
            If mfY1 = mfY2 Or moSettings.nDivideBy = 0 Then Exit Sub

            lOldPCDDrawMode = moPCD.DrawMode
            moPCD.DrawScale = mlScale
            ' While dragging, the XOR pen is used, so drawing the same figure twice in that mode
            ' cancels it out; MouseUp depends on this.
            lDrawMode = IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen)
            moPCD.ForeColor = moSettings.lColor
            moPCD.DrawMode = lDrawMode

            moPCD.LineStyle = moSettings.lLineStyle
            moPCD.LineWidth = moSettings.lLineWidth
            ' Right edge of the viewport in user units, the end point of extended levels.
            fEndX = moPCD.XDevToUser((fOri_X + fWidth), mlScale)

            'Inverse of the color for the three lines
            nwhiteColor = (moSettings.lColor And &HFFFFFF)
            nwhiteColor = Not nwhiteColor And &HFFFFFF

            'The 1/8 lines
            moPCD.Line(0, mfX1, mfY1, mfX2, mfY2, moSettings.lColor)
            ' Levels run from Y2 (nLine = divide-by) down to Y1 (nLine = 0) in equal steps; with
            ' Y1=100, Y2=180 and divide-by 8 the step is 10, so levels sit at 180, 170, ..., 100.
            If Math.Abs(mfY2 - mfY1) <> 0 Then

                fStepY = (mfY2 - mfY1) / moSettings.nDivideBy
                fDeltaX = (mfX2 - mfX1)
                fDeltaY = (mfY2 - mfY1)

                nLine = moSettings.nDivideBy
                For lStart = 0 To moSettings.nDivideBy
                    fNewY = mfY2 - (lStart * fStepY)

                    If IsValidLine(mfY2, mfY1, nLine) Then
                        ' Each level starts where it crosses the diagonal; with X1=10, X2=50 and
                        ' the level at 140, X is 50 + 40*(140-180)/80 = 30.
                        fNewX = mfX2 + (fDeltaX * (fNewY - mfY2) / fDeltaY)
                        ' Unextended levels stop at the width past the rightmost endpoint, but
                        ' never beyond the viewport edge.
                        fNewEndX = IIf(moSettings.bExtendLines, fEndX, Math.Min(Math.Max(mfX1, mfX2) + moSettings.fWidth, fEndX))

                        If moSettings.bPriceLabels Then
                            ' The level through point 1 always shows its price; in percentage mode
                            ' the others show their distance from Y1 as a share of Y1, so Y1=100
                            ' and a level at 150 read 50%, and a Y1 of zero gives an infinite or
                            ' NaN value, not an exception.
                            If nLine = 0 Then
                                DrawLabel(FormatPrice(fNewY), fNewX, fNewY)
                            Else
                                If moSettings.nScaleType = enuScaleType.enuScaleTypePercentage Then
                                    DrawLabel(FormatPrice((Math.Abs(mfY1 - fNewY) / mfY1) * 100) & "%", fNewX, fNewY)
                                Else
                                    DrawLabel(FormatPrice(fNewY), fNewX, fNewY)
                                End If
                            End If
                        End If

                        ' The alert level is drawn in cyan, and its start is remembered as the
                        ' anchor for the icon.
                        If moSettings.bAlert And nLine = moSettings.nAlertLine Then
                            moPCD.Line(0, fNewX, fNewY, fNewEndX, fNewY, RGB(0, 255, 255))
                            bAlert = True
                            fAlertX = fNewX
                            fAlertY = fNewY
                        Else
                            moPCD.Line(0, fNewX, fNewY, fNewEndX, fNewY, moSettings.lColor)
                        End If
                    End If
                    ' Decremented for every level, shown or not, so nLine stays tied to the
                    ' level's position.
                    nLine = nLine - 1
                Next
            End If

            ' Draw the bitmap representing whether alert is enabled
            If Not mbMouseIn And moSettings.bAlert And bAlert Then
                ' Converts to device units and places the 16-unit icon so its right edge sits 3
                ' units left of the level start, shifted up 7 to sit about centred on the level.
                fAlertX = Fix(moPCD.XUserToDev(fAlertX, mlScale) - 3 - 16)
                fAlertY = Fix(moPCD.YUserToDev(fAlertY, mlScale) - 7)
                moPCD.DrawScale = 0
                Call InitTexture(moPCD, mlAlertTexture)
                ' The two calls differ only in source coordinates, so enabled and disabled alerts
                ' show different parts of the texture.
                If moSettings.bAlertEnabled Then
                    moPCD.Texture(mlAlertTexture, -1, 0.015625, 0.015625, 0.515625, 0.515625, 0, 0, fAlertX, fAlertY, 16, 16)
                Else
                    moPCD.Texture(mlAlertTexture, -1, 0.515625, 0.015625, 1, 0.515625, 0, 0, fAlertX, fAlertY, 16, 16)
                End If
            End If

            ' Scale and draw mode are restored only on this path; the early exits above return
            ' before changing either.
            moPCD.DrawScale = 0
            moPCD.DrawMode = lOldPCDDrawMode

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a drag or creates the line; any drag still open is closed first through MouseUp, then
    ''' the click is hit-tested and, for the left button, the current geometry is snapshotted.
    ''' </summary>
    Public Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single,
            ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sNativeExceptionInfo As String = String.Empty
        Dim nSelect As enuSelect

        Try
            ' The viewport is cached before the null checks, so MouseUp has it even if this call
            ' returns early.
            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight

            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function

            If mbMouseIn Then
                MouseUp(nButton, nShift, fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
                mbMouseIn = False
            End If

            nSelect = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight)

            If (nButton And enuMouseButtons.enuLeftButton) Then
                mfX1Orig = mfX1
                mfX2Orig = mfX2
                mfY1Orig = mfY1
                mfY2Orig = mfY2
                mfWidthOrig = moSettings.fWidth
                mnSelect = nSelect
                ' A drag starts only when the click hit a part; a miss leaves mbMouseIn False, so
                ' MouseMove ignores later moves.
                mbMouseIn = (mnSelect <> enuSelect.enuSelectNone)

                mfX = moPCD.XDevToUser(fX, mlScale)
                mfY = moPCD.YDevToUser(fY, mlScale)

                ' For a new line, both points start on the click; DoSelection returned point 2 for
                ' it, so the drag that follows pulls out point 2.
                If Not mbRealLine Then
                    mbRealLine = True
                    mfX1 = mfX
                    mfX2 = mfX
                    mfY1 = mfY
                    mfY2 = mfY
                End If
            End If
            MouseDown = (nSelect <> enuSelect.enuSelectNone)
            ' Setting Selected redraws the handles only when the selection state changes.
            Selected = (nSelect <> enuSelect.enuSelectNone)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Applies a drag step to the grabbed part and returns True while a drag is active; the mouse
    ''' position is converted to user units, with the price magnet applied only when an endpoint is
    ''' dragged.
    ''' </summary>
    Public Overrides Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single,
            ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim bOldMagnet As Boolean
        Dim fX1 As Single
        Dim fY1 As Single
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function
            If Not mbMouseIn Then Exit Function

            MouseMove = True

            ' Check the Magnet status and turn magnet on if moving points
            bOldMagnet = (moPCD.PriceMagnet And (mnSelect = enuSelect.enuSelectPoint1 Or mnSelect = enuSelect.enuSelectPoint2))
            ' fX1 and fY1 receive the converted point, and the cases below use them as the new
            ' position.
            moPCD.PointDevToUser(fX, fY, fX1, fY1, bOldMagnet, mlScale)
            moPCD.DrawScale = 0

            Select Case mnSelect
                Case enuSelect.enuSelectPoint1
                    mfX1 = fX1
                    mfY1 = fY1

                Case enuSelect.enuSelectPoint2
                    mfX2 = fX1
                    mfY2 = fY1

                ' A width handle moves its endpoint's price by the vertical delta and stretches
                ' the extension by the horizontal delta, never below 1; a width of 5 dragged by -6
                ' becomes -1 and is clamped to 1.
                Case enuSelect.enuSelectWidth1
                    mfY1 = mfY1 + (fY1 - mfY)

                    moSettings.fWidth = moSettings.fWidth + (fX1 - mfX)
                    If moSettings.fWidth < 1 Then moSettings.fWidth = 1

                Case enuSelect.enuSelectWidth2
                    mfY2 = mfY2 + (fY1 - mfY)

                    moSettings.fWidth = moSettings.fWidth + (fX1 - mfX)
                    If moSettings.fWidth < 1 Then moSettings.fWidth = 1

                ' Moving the whole figure shifts both endpoints by the same delta and leaves the
                ' width as it is.
                Case enuSelect.enuSelectAll
                    mfX1 = mfX1 + (fX1 - mfX)
                    mfY1 = mfY1 + (fY1 - mfY)
                    mfX2 = mfX2 + (fX1 - mfX)
                    mfY2 = mfY2 + (fY1 - mfY)
            End Select
            mfX = fX1
            mfY = fY1

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Ends a drag: the XOR figure is drawn once more while mbMouseIn is still True, then X values
    ''' and width are rounded and the figure is drawn with the normal pen.
    ''' </summary>
    Public Overrides Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single,
            ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function
            If Not mbMouseIn Then Exit Function

            Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)
            mbMouseIn = False
            ' Only X values and the width are rounded to whole units; prices keep their dragged
            ' value.
            mfX1 = Math.Round(mfX1)
            mfX2 = Math.Round(mfX2)

            moSettings.fWidth = Math.Round(moSettings.fWidth)

            Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)
            mnSelect = enuSelect.enuSelectNone

            ' get the start point for the alert
            If mfX1Orig <> mfX1 Or mfX2Orig <> mfX2 Or mfY1Orig <> mfY1 Or mfY2Orig <> mfY2 Or mfWidthOrig <> moSettings.fWidth Then
                moSettings.nAlertLine = IIf(mfX1 <= mfX2, 0, moSettings.nDivideBy)
                moPCD.GraphChange(Me)
            End If
            MouseUp = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Shows the settings dialog modally, titled by subtype, and returns its SettingsChanged flag,
    ''' read before the form is disposed.
    ''' </summary>
    Public Overrides Function DoSettings(ByVal oParent As Object) As Boolean
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            Dim oSettingsForm As frmTrendLineSet

            oSettingsForm = New frmTrendLineSet
            oSettingsForm.Initialize(Me, moPCD)
            oSettingsForm.Text = TL(IIf(moSettings.nSubType = enuGraphType.enuGraphTypeEights, "Eights Study Settings", "Fibonacci Retracement Settings"))
            oSettingsForm.ShowDialog()

            Dim bChanged As Boolean = oSettingsForm.SettingsChanged
            oSettingsForm.Dispose()
            Return bChanged

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Decides from the stored dates and prices whether the line falls outside the given date range
    ''' and rectangle; a line that should stay may have its stored dates shifted.
    ''' </summary>
    Public Overrides Function IsOutdated(ByVal oDP As COTDPBase, ByVal dMinX As Date, ByVal dMaxX As Date,
            ByVal fXLeft As Single, ByVal fYBottom As Single, ByVal fXRight As Single,
            ByVal fYTop As Single) As Boolean
        Dim p1 As TypePoint
        Dim p2 As TypePoint
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim dTemp As Date
            Dim bP1 As Boolean
            Dim bP2 As Boolean
            Dim pWorkP1 As TypePoint
            Dim pWorkP2 As TypePoint
            Dim pUL As TypePoint
            Dim pLR As TypePoint

            ' The date range and the rectangle corners are put in order so later comparisons do
            ' not depend on the order the caller passed them in.
            If dMinX > dMaxX Then
                dTemp = dMinX
                dMinX = dMaxX
                dMaxX = dTemp
            End If

            pUL.dX = Math.Min(fXLeft, fXRight)
            pUL.dY = Math.Min(fYTop, fYBottom)
            pLR.dX = Math.Max(fXLeft, fXRight)
            pLR.dY = Math.Max(fYTop, fYBottom)

            With moSettings
                'Copy the points to the work points
                'Convert Drawn scale points to work points
                If .dX1 < dMinX Or .dX1 > dMaxX _
                        Or .dX2 < dMinX Or .dX2 > dMaxX Then
                    IsOutdated = True
                    Exit Function
                Else
                    If .nCompression <= 0 Then
                        IsOutdated = True
                        Exit Function
                    End If
                    ' Across timeframes the dates are mapped with the data's own period and
                    ' compression, otherwise with the ones the line was drawn on.
                    If .bShowAcrossTimeframes Then
                        pWorkP1.dX = oDP.ConvertDateToTBO(.dX1, oDP.Periodicity, oDP.Compression)
                        pWorkP1.dY = .fY1
                        pWorkP2.dX = oDP.ConvertDateToTBO(.dX2, oDP.Periodicity, oDP.Compression)
                        pWorkP2.dY = .fY2
                    Else
                        pWorkP1.dX = oDP.ConvertDateToTBO(.dX1, .nPeriod, .nCompression)
                        pWorkP1.dY = .fY1
                        pWorkP2.dX = oDP.ConvertDateToTBO(.dX2, .nPeriod, .nCompression)
                        pWorkP2.dY = .fY2
                    End If
                End If
            End With

            bP1 = PointInRect(pWorkP1, pUL, pLR, True)
            bP2 = PointInRect(pWorkP2, pUL, pLR, True)

            ' A line with either point inside the rectangle is kept unchanged.
            If (bP1 Or bP2) = True Then
                IsOutdated = False
                Exit Function
            Else
                ' Both prices lie outside the rectangle's vertical span; this counts as outdated
                ' only when the timeframe matches the one the line was drawn on.
                If ((moSettings.fY1 < pUL.dY Or moSettings.fY1 > pLR.dY) And (moSettings.fY2 < pUL.dY Or moSettings.fY2 > pLR.dY)) Then
                    'Its completely vertical out of bounds
                    If (moSettings.nPeriod <> oDP.Periodicity Or moSettings.nCompression <> oDP.Compression) Then
                        IsOutdated = False
                        Exit Function

                    Else
                        IsOutdated = True
                        Exit Function
                    End If
                End If
            End If

            With moSettings
                p1.dX = fXLeft
                ' Otherwise the line is moved so its first point sits at the rectangle's left
                ' edge, keeping its TBO span: points at 100 and 130 with fXLeft 400 become 400 and
                ' 430, and the stored dates are rewritten.
                p2.dX = fXLeft + (pWorkP2.dX - pWorkP1.dX)

                'backward coversion...set the moSettings object back to work points
                If .bShowAcrossTimeframes Then
                    .dX1 = oDP.ConvertTBOToDate(p1.dX, oDP.Periodicity, oDP.Compression)
                    .dX2 = oDP.ConvertTBOToDate(p2.dX, oDP.Periodicity, oDP.Compression)
                Else
                    .dX1 = oDP.ConvertTBOToDate(p1.dX, .nPeriod, .nCompression)
                    .dX2 = oDP.ConvertTBOToDate(p2.dX, .nPeriod, .nCompression)
                End If
            End With
            IsOutdated = False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

#Region "Local Function and subs"
    '******************************
    ' Sub updates standard settings to a new default set
    Private Sub SetDefaultSettings(ByRef abySettings() As Byte)
        ' Copies only style, level and scale fields from the defaults, leaving tag, alert,
        ' timeframe, subtype and positions as they are.
        Dim oNewSettings As New CDrawSettingsEights

        oNewSettings.LoadFromBinary(abySettings)

        '/ Update the standard settings to the new settings without
        '/ overriding personal settings. NOTE: CDrawSettings is the
        '/ only settings that changes the default on toolbar. This is
        '/ by design.
        With moSettings
            .bExtendLines = oNewSettings.bExtendLines
            .bPriceLabels = oNewSettings.bPriceLabels
            .fWidth = oNewSettings.fWidth
            .lColor = oNewSettings.lColor
            .lLineStyle = oNewSettings.lLineStyle
            .lLineWidth = oNewSettings.lLineWidth
            .nDivideBy = oNewSettings.nDivideBy
            .nScaleType = oNewSettings.nScaleType
            .bShowAcrossTimeframes = oNewSettings.bShowAcrossTimeframes
        End With
    End Sub

    ' Draws the selection points with the right color
    Private Sub DrawSelection()
        Dim fX1 As Single
        Dim fX2 As Single
        Dim fX3 As Single
        Dim fY1 As Single
        Dim fY2 As Single
        Dim nColor As Integer
        Dim lOldPCDDrawMode As enuPCDDrawMode
        Dim lDrawMode As enuPCDDrawMode
        Dim nOldStyle As Short
        Dim nOldWidth As Short

        ' Handles are placed in device units, with the extension end computed only when levels are
        ' not extended, matching the width handles DoSelection tests.
        fX1 = moPCD.XUserToDev(mfX1, mlScale)
        fY1 = moPCD.YUserToDev(mfY1, mlScale)
        fX2 = moPCD.XUserToDev(mfX2, mlScale)
        fY2 = moPCD.YUserToDev(mfY2, mlScale)

        If Not moSettings.bExtendLines Then
            fX3 = moPCD.XUserToDev(Math.Max(mfX1, mfX2) + moSettings.fWidth, mlScale)
        End If
        lOldPCDDrawMode = moPCD.DrawMode
        nOldStyle = moPCD.LineStyle
        nOldWidth = moPCD.LineWidth
        ' Uses the XOR pen while dragging, like Draw, so handle drawing cancels the same way.
        lDrawMode = IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen)
        moPCD.DrawMode = lDrawMode
        moPCD.LineStyle = enuLineStyle.enuLineStyleSolid
        moPCD.LineWidth = 1
        moPCD.ForeColor = moSettings.lColor
        moPCD.DrawScale = 0

        '/ Highlight Color
        nColor = HighLightColor(moPCD.BackColor)
        ' ... selection points
        moPCD.Line(22, fX1 - 3, fY1 - 3, fX1 + 3, fY1 + 3, nColor)
        moPCD.Line(22, fX2 - 3, fY2 - 3, fX2 + 3, fY2 + 3, nColor)

        If Not moSettings.bExtendLines Then
            moPCD.Line(22, fX3 - 3, fY1 - 3, fX3 + 3, fY1 + 3, nColor)
            moPCD.Line(22, fX3 - 3, fY2 - 3, fX3 + 3, fY2 + 3, nColor)
        End If

        ' Style, width and draw mode are restored; DrawScale is left at 0.
        moPCD.LineStyle = nOldStyle
        moPCD.LineWidth = nOldWidth
        moPCD.DrawMode = lOldPCDDrawMode
    End Sub

    ' Finds what the user click selected to move.
    Private Function DoSelection(ByVal x As Single, ByVal y As Single, ByVal fOri_X As Single,
        ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, Optional ByRef bBoxes As Boolean = True) As enuSelect
        Dim fX1 As Single
        Dim fY1 As Single
        Dim fX2 As Single
        Dim fY2 As Single

        Dim fStepY As Single
        Dim fDeltaX As Double
        Dim fDeltaY As Double
        Dim dOffsetX As Double
        Dim fNewY As Single
        Dim fNewX As Single
        Dim fNewEndX As Single
        Dim fEndX As Single

        Dim fLabelSize As Single 'if labels drawn... size of them
        Dim fWidthSize As Single 'Width of extension
        Dim nLine As Short
        Dim nLabel As Short

        Try
            ' Hit-tests in device units, in priority order: point 1, point 2, the diagonal, then
            ' each level with its width handles; the first match wins, so coinciding points select
            ' point 1.
            DoSelection = enuSelect.enuSelectNone

            If Not mbRealLine Then
                DoSelection = enuSelect.enuSelectPoint2
                Exit Function
            End If
            ' nLabel tracks progress and is written to the log if an exception occurs.
            nLabel = 1
            'get the dev coords for the points
            fX1 = moPCD.XUserToDev(mfX1, mlScale)
            fY1 = moPCD.YUserToDev(mfY1, mlScale)
            fX2 = moPCD.XUserToDev(mfX2, mlScale)
            fY2 = moPCD.YUserToDev(mfY2, mlScale)

            nLabel = 2
            ' With labels on, the width of the first price's text is used as the label size for
            ' every level.
            If moSettings.bPriceLabels Then
                fLabelSize = moPCD.TextWidth(Format(mfY1, "0.00"))
            End If

            nLabel = 3
            fEndX = fOri_X + fWidth
            ' The width is turned into device units by converting it and subtracting the converted
            ' origin.
            fWidthSize = moPCD.XUserToDev(moSettings.fWidth, mlScale) _
                            - moPCD.XUserToDev(0, mlScale)

            nLabel = 4
            'is it part of the line?
            If bBoxes And Math.Abs(x - fX1) <= 3 And Math.Abs(y - fY1) <= 3 Then
                DoSelection = enuSelect.enuSelectPoint1
                Exit Function
            End If

            'is it part of the line?
            If bBoxes And Math.Abs(x - fX2) <= 3 And Math.Abs(y - fY2) <= 3 Then
                DoSelection = enuSelect.enuSelectPoint2
                Exit Function
            End If

            'calculate the slope of the line
            If (Math.Abs(mfY2 - mfY1) <> 0 And Math.Abs(fY2 - fY1) <> 0) Then
                nLabel = 5

                If PointOnSegment(x, y, fX1, fY1, fX2, fY2, 4) Then
                    DoSelection = enuSelect.enuSelectAll
                Else
                    'The eight lines
                    nLabel = 6
                    fStepY = ((fY2 - fY1) / moSettings.nDivideBy)
                    fDeltaX = (fX2 - fX1)
                    fDeltaY = (fY2 - fY1)

                    nLine = moSettings.nDivideBy
                    nLabel = 7
                    ' Walks the levels in device units from Y2 toward Y1, counting nLine down from
                    ' divide-by like Draw so IsValidLine picks the same levels.
                    For fNewY = fY2 To fY1 Step -fStepY

                        If IsValidLine(fY2, fY1, nLine) Then
                            nLabel = 8

                            dOffsetX = (fDeltaX * (fNewY - fY2) / fDeltaY)
                            nLabel = 81
                            fNewX = fX2 + dOffsetX
                            nLabel = 82
                            fNewEndX = IIf(moSettings.bExtendLines, fEndX, Math.Min(Math.Max(fX1, fX2) + fWidthSize, fEndX))

                            nLabel = 9
                            ' Width handles exist only on unextended lines, at the first and last
                            ' levels, and sit at the extension end.
                            If Not moSettings.bExtendLines And (fNewY = fY1 Or fNewY = fY2) Then
                                If Math.Abs(x - fNewEndX) <= 3 And Math.Abs(y - fNewY) <= 3 Then
                                    DoSelection = IIf(fNewY = fY1, enuSelect.enuSelectWidth1, enuSelect.enuSelectWidth2)
                                    Exit For
                                End If
                            End If

                            nLabel = 10
                            ' The hit span starts left of the level by the label width plus 3, so
                            ' clicking a price label selects the figure.
                            If moSettings.bPriceLabels Then
                                fNewX = fNewX - fLabelSize - 3
                            End If

                            nLabel = 11
                            If PointOnSegment(x, y, fNewX, fNewY, fNewEndX, fNewY, 4) Then
                                DoSelection = enuSelect.enuSelectAll
                                Exit For
                            End If
                        End If
                        nLine = nLine - 1

                    Next
                End If
            End If

        Catch ex As Exception
            ' Logs the working values and rethrows, so callers still see the failure.
            Log("Label: " & nLabel & "    NumLines: " &
                     moSettings.nDivideBy & "; " & mlScale & "; " & fDeltaY & "; " & fDeltaX & "; " & dOffsetX & "; " & mfX1 &
                     "; " & mfX2 & fX1 & "; " & fX2 & "; " & fNewY & "; " & mfY1 & "; " & mfY2 & "; " & fY1 & "; " & fY2 & "; " &
                     fNewX & "; " & fNewEndX & "; " & fWidthSize)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The eighths subtype shows every level; the Fibonacci subtype shows only levels 0, 3, 4, 5
    ''' and 8 (with divide-by 8, 0, 3/8, 4/8, 5/8 and all of the range from Y1); any other subtype
    ''' returns the default False, so no levels are drawn.
    ''' </summary>
    Private Function IsValidLine(ByVal fHigh As Single, ByVal fLow As Single, ByVal nLine As Short) As Boolean
        Select Case moSettings.nSubType
            Case enuGraphType.enuGraphTypeEights
                IsValidLine = True

            Case enuGraphType.enuGraphTypeFibonacciRetracement
                IsValidLine = (nLine = 0 Or nLine = 3 Or nLine = 4 Or nLine = 5 Or nLine = 8)
        End Select
    End Function


    Private Sub DrawLabel(ByVal sLabel As String, ByVal fX As Single, ByVal fY As Single)
        Dim fX1 As Single
        Dim fY1 As Single

        Dim fDeltaX As Single
        Dim fDeltaY As Single
        Dim nOldDrawScale As Integer

        ' A 2-device-unit offset in user units; the text moves left by it and up or down by it,
        ' the vertical sign flipping with whether point 1 is left of point 2.
        fDeltaX = Math.Abs(moPCD.XDevToUser(2, mlScale) - moPCD.XDevToUser(0, mlScale))
        fDeltaY = Math.Abs(moPCD.YDevToUser(2, mlScale) - moPCD.YDevToUser(0, mlScale))
        fDeltaY = Math.Abs(fDeltaY) * IIf(mfX1 < mfX2, -1, 1)

        ' Text is placed in device units with DrawScale 0, and the previous scale is restored
        ' afterwards.
        nOldDrawScale = moPCD.DrawScale
        moPCD.DrawScale = 0

        fX1 = moPCD.XUserToDev(fX - fDeltaX, mlScale)
        fY1 = moPCD.YUserToDev(fY + fDeltaY, mlScale)
        moPCD.Text(sLabel, fX1, fY1, 0, 0, moPCD.Palette(enuPCDPalette.enuPalGraphText), Nothing, enuTextFormat.enuTextFormatSingleLine Or enuTextFormat.enuTextFormatLeft)

        moPCD.DrawScale = nOldDrawScale
    End Sub

    Private Function FormatPrice(ByVal fPrice As Single) As String
        Dim sFormat As String
        Dim fMinY As Single

        ' Decimals follow the lower of the two prices: below 3 gives four places, below 10 three,
        ' else two, so prices 2.5 and 40 format as 0.0000; percentage labels use the same rule.
        fMinY = Math.Min(mfY1, mfY2)
        If fMinY < 3 Then
            sFormat = "0.0000"
        Else
            If fMinY < 10 Then
                sFormat = "0.000"
            Else
                sFormat = "0.00"
            End If
        End If

        FormatPrice = Format(fPrice, sFormat)
    End Function
#End Region

    Public Sub New()
        MyBase.New()
        moSettings = New CDrawSettingsEights()
        ' InitTexture loads the alert texture while the handle is -1.
        mlAlertTexture = -1
    End Sub

End Class
