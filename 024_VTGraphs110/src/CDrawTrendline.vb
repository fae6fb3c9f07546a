' Implements a chart trendline graph that a host picture drives through the CGraphBase overrides:
' it holds two endpoints, draws them, and lets the user create, select and drag them with the
' mouse. Working endpoints live in mfX1, mfY1, mfX2 and mfY2 as chart user coordinates. moSettings
' holds the persisted copy as dates and prices, which GetSettings, SetSettings, Initialize and
' IsOutdated convert back and forth through moDP. Initialize must run first, because Draw, Delete
' and the mouse handlers exit early while moPCD or moDP is Nothing. A drag runs MouseDown, then
' MouseMove calls, then MouseUp, which rounds the X values and calls GraphChange when anything
' moved.
Option Strict On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

<ComClass("D2C55E02-F9B5-48CE-93A8-A0DF3A508931", "8DB43B83-08D8-4087-BF53-EF55DC1BE831")> _
Public Class CDrawTrendline
    Inherits CGraphBase

#Region " Variables "
    ''' <summary>
    ''' Picture the line draws on and converts coordinates with. It is set by Initialize and
    ''' receives GraphChange calls when the line changes.
    ''' </summary>
    Private moPCD As IOTPicture

    ''' <summary>
    ''' Handle of the alert icon texture that Draw passes to InitTexture and moPCD.Texture.
    ''' </summary>
    Private mlAlertTexture As Int32

    ''' <summary>
    ''' True once the line has endpoints, either from a first left click in MouseDown or from saved
    ''' settings with both dates set. While it is False, DoSelection reports a point 2 hit anywhere,
    ''' so the first click starts a new line.
    ''' </summary>
    Private mbRealLine As Boolean
    ''' <summary>
    ''' True while a left-button drag of a hit part is in progress. It switches Draw and
    ''' DrawSelection to the XOR pen and gates MouseMove and MouseUp.
    ''' </summary>
    Private mbMouseIn As Boolean

    ''' <summary>
    ''' Part being dragged, taken from DoSelection at MouseDown and reset to none in MouseUp.
    ''' MouseMove uses it to decide which coordinates follow the pointer.
    ''' </summary>
    Private mnSelect As enuSelect
    ''' <summary>
    ''' Read by IsEmpty and Draw. Changing it through Selected draws the endpoint boxes when it
    ''' turns True.
    ''' </summary>
    Private mbSelected As Boolean

    ''' <summary>
    ''' Endpoints in chart user coordinates. X values are what ConvertDateToTBO returns for the
    ''' current data and are rounded to whole numbers at MouseUp. Y values are the prices exposed as
    ''' Price1 and Price2.
    ''' </summary>
    Private mfX1 As Single
    Private mfX2 As Single
    Private mfY1 As Single
    Private mfY2 As Single

    ''' <summary>
    ''' Copy of the endpoints taken at a left-button MouseDown. MouseUp compares against it and
    ''' calls GraphChange only when some coordinate differs.
    ''' </summary>
    Private mfX1Orig As Single
    Private mfX2Orig As Single
    Private mfY1Orig As Single
    Private mfY2Orig As Single
    ''' <summary>
    ''' Last pointer position in user coordinates. A whole-line drag moves both endpoints by the
    ''' difference from it, then stores the new position here.
    ''' </summary>
    Private mfX As Single
    Private mfY As Single

    ''' <summary>
    ''' Plot rectangle from the latest Draw or MouseDown. MouseUp redraws with these cached values
    ''' rather than with its own arguments.
    ''' </summary>
    Private mfOri_X As Single
    Private mfOri_Y As Single
    Private mfWidth As Single
    Private mfHeight As Single
#End Region

#Region " Properties/Methods "
    ''' <summary>
    ''' Persisted settings: style, colour, alert flags, timeframe, and the date and price copy of
    ''' the endpoints.
    ''' </summary>
    Private moSettings As CDrawSettingsTrendline

    ''' <summary>
    ''' Result of a hit test: nothing, the box of one endpoint, or the line body for a whole-line
    ''' move.
    ''' </summary>
    Private Enum enuSelect
        enuSelectNone
        enuSelectPoint1
        enuSelectPoint2
        enuSelectAll
    End Enum

#Region " Common "
    Public Overrides ReadOnly Property Name() As String
        Get
            ' The label is the fixed text followed by moDP.Symbol when data is attached; with no
            ' data only the fixed text is returned.
            Dim sNativeInfo As String = String.Empty

            Try
                Dim sName As String = "CDrawTrendLine: "

                If moDP IsNot Nothing Then sName += moDP.Symbol

                Name = sName

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description,
                                                         ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)

            End Try
        End Get
    End Property

    ''' <summary>
    ''' Maps a property id to a setting or an endpoint. Ids from enuTrendlineProp and from
    ''' enuGraphProp share one Select Case on the same Short, so if two values coincide the earlier
    ''' Case wins. Date properties turn mfX1 or mfX2 into a date through moDP and fall back to the
    ''' current time without data. Unknown ids return 0.
    ''' </summary>
    Public Overrides Function GetProperties(ByVal nPropId As Short) As Object
        Dim sNativeInfo As String = String.Empty

        Try
            'Note: called to retrieve properties
            Select Case nPropId
                Case enuTrendlineProp.enuLinePropStyle
                    GetProperties = moSettings.lLineStyle
                Case enuTrendlineProp.enuLinePropWidth
                    GetProperties = moSettings.lLineWidth
                Case enuTrendlineProp.enuLinePropColor
                    GetProperties = moSettings.lColor
                Case enuTrendlineProp.enuLinePropDate1
                    If moDP IsNot Nothing Then
                        GetProperties = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    Else
                        GetProperties = Now
                    End If
                Case enuTrendlineProp.enuLinePropDate2
                    If moDP IsNot Nothing Then
                        GetProperties = ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    Else
                        GetProperties = Now
                    End If
                Case enuTrendlineProp.enuLinePropPrice1
                    GetProperties = mfY1
                Case enuTrendlineProp.enuLinePropPrice2
                    GetProperties = mfY2
                Case enuTrendlineProp.enuLinePropTag
                    GetProperties = moSettings.lTag
                Case enuTrendlineProp.enuLinePropAlert
                    GetProperties = moSettings.bAlert
                Case enuTrendlineProp.enuLinePropAlertEnabled
                    GetProperties = moSettings.bEnabled
                Case CShort(enuGraphProp.enuGraphType)
                    GetProperties = moSettings.GraphType
                Case CShort(enuGraphProp.enuGraphPropChartZone)
                    GetProperties = moSettings.nChartZone
                Case CShort(enuGraphProp.enuGraphPropDataPeriod)
                    GetProperties = moSettings.nPeriod
                Case CShort(enuGraphProp.enuGraphPropDataCompression)
                    GetProperties = moSettings.nCompression
                Case CShort(enuGraphProp.enuGraphTPExchange)
                    GetProperties = moSettings.sTPExchange
                Case CShort(enuGraphProp.enuGraphPropShowAcrossAllTimeframes)
                    GetProperties = moSettings.bShowAcrossTimeframes
                Case Else
                    GetProperties = 0
            End Select

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description,
                                                     ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Writes one property from an Object value, converting it with CInt, CSng, CBool, CByte,
    ''' CShort or CStr to the field's type. Date properties need moDP to map the date to an X
    ''' coordinate and are dropped without it. Unknown ids are ignored.
    ''' </summary>
    Public Overrides Sub SetProperties(ByVal nPropID As Short, ByVal Value As Object)
        Dim sNativeInfo As String = String.Empty

        Try
            Dim bUpdateGraph As Boolean

            'Note: called to set properties
            Select Case nPropID
                Case enuTrendlineProp.enuLinePropStyle
                    moSettings.lLineStyle = CInt(Value)
                Case enuTrendlineProp.enuLinePropWidth
                    moSettings.lLineWidth = CInt(Value)
                Case enuTrendlineProp.enuLinePropColor
                    moSettings.lColor = CInt(Value)
                Case enuTrendlineProp.enuLinePropDate1
                    If moDP IsNot Nothing Then
                        mfX1 = ConvertDateToTBO(CDate(Value), moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
                    End If
                Case enuTrendlineProp.enuLinePropDate2
                    If moDP IsNot Nothing Then
                        mfX2 = ConvertDateToTBO(CDate(Value), moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
                    End If
                Case enuTrendlineProp.enuLinePropPrice1
                    mfY1 = CSng(Value)
                Case enuTrendlineProp.enuLinePropPrice2
                    mfY2 = CSng(Value)
                Case enuTrendlineProp.enuLinePropTag
                    moSettings.lTag = CInt(Value)
                Case enuTrendlineProp.enuLinePropAlert
                    moSettings.bAlert = CBool(Value)
                    bUpdateGraph = True
                Case CShort(enuGraphProp.enuGraphPropShowAcrossAllTimeframes)
                    moSettings.bShowAcrossTimeframes = CBool(Value)
                    bUpdateGraph = True
                Case enuTrendlineProp.enuLinePropAlertEnabled
                    moSettings.bEnabled = CBool(Value)
                Case CShort(enuGraphProp.enuGraphType)
                    moSettings.GraphType = CType(CInt(Value), enuGraphType)
                Case CShort(enuGraphProp.enuGraphPropChartZone)
                    moSettings.nChartZone = CByte(Value)
                Case CShort(enuGraphProp.enuGraphPropDataPeriod)
                    moSettings.nPeriod = CType(CInt(Value), enuPeriodicity)
                Case CShort(enuGraphProp.enuGraphPropDataCompression)
                    moSettings.nCompression = CShort(Value)
                Case CShort(enuGraphProp.enuGraphTPExchange)
                    moSettings.sTPExchange = CStr(Value)
            End Select

            ' bUpdateGraph is set only by the alert and across-timeframes cases, so only those
            ' changes reach the picture, and only after Initialize has supplied moPCD.
            If bUpdateGraph And Not moPCD Is Nothing Then moPCD.GraphChange(Me)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description,
                                                     ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)

        End Try
    End Sub

    ''' <summary>
    ''' Returns the same value as the Tag id in GetProperties.
    ''' </summary>
    Public Overrides Function GetTag() As Object
        Dim sNativeInfo As String = String.Empty

        Try
            'Note: Called to get the graph's public tag
            GetTag = moSettings.lTag

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description,
                                                     ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Stores the tag as Int32 through CInt, so the value must be convertible to a number.
    ''' </summary>
    Public Overrides Sub SetTag(ByVal Value As Object)
        Dim sNativeInfo As String = String.Empty

        Try
            'Note: called to set a public tag in the graph
            moSettings.lTag = CInt(Value)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description,
                                                     ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)

        End Try
    End Sub

    Public Overrides ReadOnly Property Type() As enuGraphType
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                'Note: The Type property specifies the type of the graph
                Type = moSettings.GraphType

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description,
                                                         ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)

            End Try
        End Get
    End Property

    ''' <summary>
    ''' The getter returns mbSelected, the value the setter stores.
    ''' </summary>
    Public Overrides Property Selected() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                'Note: Get the selection state of the graph
                Selected = mbSelected

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description,
                                                         ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)

            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' Compared before the assignment, so that setting the same value again draws nothing.
            Dim bRedraw As Boolean = Not mbSelected = Value

            'Note: Set the selection state of the graph. Should typically call draw
            'when state changes
            mbSelected = Value

            ' Only a change to True draws the endpoint boxes; clearing the selection draws nothing
            ' here.
            If bRedraw Then

                If mbSelected Then
                    DrawSelection()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Serializes the line for storage and returns Nothing for a line that IsEmpty rejects. Before
    ''' writing, it copies the current endpoints into moSettings. Dates are copied only when moDP's
    ''' periodicity and compression equal the stored ones, so a line viewed on another timeframe
    ''' keeps the dates it was saved with. Prices are copied whenever data is attached.
    ''' </summary>
    Public Overrides Function GetSettings() As Byte()
        Dim sNativeInfo As String = String.Empty

        Try
            If IsEmpty Then
                GetSettings = Nothing
                Exit Function
            End If

            If Not moDP Is Nothing Then
                If moDP.Periodicity = moSettings.nPeriod And moDP.Compression = moSettings.nCompression Then
                    moSettings.dX1 = CType(ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression), DateTime)
                    moSettings.dX2 = CType(ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression), DateTime)
                End If

                moSettings.fY1 = mfY1
                moSettings.fY2 = mfY2
            End If

            ' CByte of True is nonzero, and SetSettings and Initialize read the flag back with
            ' CBool.
            moSettings.nRealLine = CByte(mbRealLine)

            GetSettings = moSettings.WriteToBinary

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description,
                                                     ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Loads binary settings. The endpoints are rebuilt only for a real line with data attached and
    ''' both dates different from the OLE Automation zero date. Otherwise mfX1 to mfY2 keep their
    ''' current values, and Initialize can rebuild them once data arrives.
    ''' </summary>
    Public Overrides Sub SetSettings(ByVal Value As Byte())
        Dim sNativeInfo As String = String.Empty

        Try
            moSettings.LoadFromBinary(Value)
            mbRealLine = CBool(moSettings.nRealLine)

            ' And does not short-circuit here, so both date comparisons run even when moDP is
            ' Nothing; they only read moSettings.
            If mbRealLine And Not moDP Is Nothing And moSettings.dX1 <> Date.FromOADate(0) And moSettings.dX2 <> Date.FromOADate(0) Then
                mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
                mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
                mfY1 = moSettings.fY1
                mfY2 = moSettings.fY2
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description,
                                                     ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)

        End Try
    End Sub

    ''' <summary>
    ''' A line counts as empty only when data is attached and it is not selected. It is then empty
    ''' when either X is zero or negative, or when both endpoints coincide and the timeframes
    ''' differ. Example on time-based data with equal periodicity: stored compression 5 against moDP
    ''' compression 1 gives bSameTimeframe True, so two identical points at X 10 are not empty.
    ''' Stored compression 1 against 5 gives False, and the same line is empty.
    ''' </summary>
    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Dim bSameTimeframe As Boolean = False

                If Not moDP Is Nothing AndAlso Not moSettings Is Nothing Then
                    ' For data that is not time-based, only an exact match of periodicity and
                    ' compression counts. For time-based data, a stored periodicity above moDP's,
                    ' or an equal periodicity with a stored compression at least moDP's, also
                    ' counts.
                    If Not moDP.Period.TimeBased Then
                        bSameTimeframe = Not (moDP.Periodicity <> moSettings.nPeriod OrElse moDP.Compression <> moSettings.nCompression)
                    Else
                        bSameTimeframe = Not (moDP.Periodicity > moSettings.nPeriod OrElse (moDP.Periodicity = moSettings.nPeriod And moDP.Compression > moSettings.nCompression))
                    End If
                End If

                ' Without moDP this is always False, whatever the coordinates.
                IsEmpty = (Not moDP Is Nothing And Not mbSelected And (mfX1 <= 0 Or mfX2 <= 0 Or (Not bSameTimeframe And mfX1 = mfX2 And mfY1 = mfY2)))

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description,
                                                         ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)

            End Try
        End Get
    End Property
#End Region

#Region " Drawing/UI Interaction "
    ''' <summary>
    ''' Attaches the picture and data, then prepares the line. A new line takes default style
    ''' settings from the picture when it has any, otherwise the palette's line colour. It also
    ''' takes moDP's periodicity, compression and exchange, and starts with the alert enabled. A
    ''' real line rebuilds its endpoints from the stored dates and prices.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As COTDPBase)
        Dim sNativeInfo As String = String.Empty

        Try
            Dim vDefSettings As Object

            'Note: Called to initialize the graph with the picture it belongs to
            moDP = oDP
            moPCD = oPicture

            ' moPCD is stored even when data is missing, but nothing else is set up without moDP.
            If moDP Is Nothing Then Exit Sub

            If Not mbRealLine Then
                'Order Matters
                If moPCD.GetDefaultSettings(moSettings.GraphType, vDefSettings) Then
                    ' Only colour, style, width and the across-timeframes flag come from the
                    ' defaults blob.
                    SetDefaultSettings(CType(vDefSettings, Byte()))
                Else
                    moSettings.lColor = CInt(moPCD.Palette(enuPCDPalette.enuPalGraphLine))
                End If

                moSettings.nPeriod = moDP.Periodicity
                moSettings.nCompression = moDP.Compression

                moSettings.sTPExchange = moDP.TradePeriodPC.Exchange

                moSettings.bEnabled = True
            Else
                If moSettings.dX1 <> Date.FromOADate(0) And moSettings.dX2 <> Date.FromOADate(0) Then
                    mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
                    mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
                    mfY1 = moSettings.fY1
                    mfY2 = moSettings.fY2
                Else
                    ' Either date is the zero date. Clearing the flag makes the next MouseDown
                    ' start the line afresh at the click.
                    mbRealLine = False
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description,
                                                     ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)

        End Try
    End Sub

    ''' <summary>
    ''' Hit test for deletion. It passes bBoxes False, so the endpoint boxes get no priority and
    ''' only the PointOnLine test within DoSelection's rectangle counts. A graph without a real line
    ''' returns True, because DoSelection then reports point 2.
    ''' </summary>
    Public Overrides Function Delete(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function

            Delete = (DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight, False) <> enuSelect.enuSelectNone)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description,
                                                     ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Caches the plot rectangle for MouseUp, draws the selection boxes when selected, then draws
    ''' the line through the base class and finally the alert icon.
    ''' </summary>
    Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim sNativeInfo As String = String.Empty

        Try
            Dim fTX1 As Single
            Dim fTY1 As Single

            Dim nDrawMode As enuPCDDrawMode
            Dim nLineStyle As enuLineStyle

            If moPCD Is Nothing Or moDP Is Nothing Then Exit Sub

            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight

            If mbSelected Then DrawSelection()

            ' Checked after the boxes, so a selected line whose two endpoints are equal still
            ' shows its box but draws no line.
            If mfX1 = mfX2 And mfY1 = mfY2 Then Exit Sub

            ' The draw mode is saved here and restored at the end; the line style, width, colour
            ' and scale set below are not restored.
            nDrawMode = moPCD.DrawMode
            nLineStyle = CType(moSettings.lLineStyle, enuLineStyle)

            ' While dragging, the XOR pen lets the next draw of the same line undo this one, which
            ' MouseUp relies on. Otherwise the line is drawn with the normal copy pen.
            moPCD.DrawMode = CType(IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen), enuPCDDrawMode)
            moPCD.DrawScale = mlScale
            moPCD.ForeColor = moSettings.lColor
            moPCD.LineStyle = nLineStyle
            moPCD.LineWidth = CShort(moSettings.lLineWidth)

            MyBase.DrawTrendLine(moSettings.GraphType, moPCD, fOri_X, fOri_Y, fWidth, fHeight, mfX1, mfY1, mfX2, mfY2, nLineStyle, moSettings.lColor)

            ' The alert icon is skipped during a drag. Its 16 by 16 box starts 4 device pixels
            ' right of and 1 below the first endpoint, truncated by Fix. For example, a point at
            ' device 120.7, 80.2 gives 124, 81.
            If Not mbMouseIn And moSettings.bAlert Then
                fTX1 = Fix(moPCD.XUserToDev(mfX1, mlScale) + 3 + 1)
                fTY1 = Fix(moPCD.YUserToDev(mfY1, mlScale) + 1)

                moPCD.DrawScale = 0

                InitTexture(moPCD, mlAlertTexture)

                ' Enabled and disabled alerts take different source regions of the same texture.
                If moSettings.bEnabled Then
                    moPCD.Texture(mlAlertTexture, -1, 0.015625F, 0.015625F, 0.515625F, 0.515625F, 0, 0, fTX1, fTY1, 16, 16)
                Else
                    moPCD.Texture(mlAlertTexture, -1, 0.515625F, 0.015625F, 1, 0.515625F, 0, 0, fTX1, fTY1, 16, 16)
                End If
            End If

            moPCD.DrawMode = nDrawMode

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description,
                                                     ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)

        End Try
    End Sub

    ''' <summary>
    ''' Starts a click or drag, finishing any drag still open through MouseUp first. For the left
    ''' button it records the starting endpoints and pointer and chooses the part to drag. On a line
    ''' that is not real yet, both endpoints collapse onto the click. Because DoSelection reported
    ''' point 2, the following moves pull the second endpoint away and so create the line. Returns
    ''' True and selects the graph when something was hit; other buttons only update the selection.
    ''' </summary>
    Public Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            Dim nSelect As enuSelect

            ' The plot rectangle is cached before the null checks, so it is current even when
            ' nothing else runs.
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

            If (nButton And enuMouseButtons.enuLeftButton) <> 0 Then
                mfX1Orig = mfX1
                mfX2Orig = mfX2

                mfY1Orig = mfY1
                mfY2Orig = mfY2

                mnSelect = nSelect

                ' Only a hit starts a drag. A left click on empty space leaves mbMouseIn False, so
                ' MouseMove and MouseUp then do nothing.
                mbMouseIn = mnSelect <> enuSelect.enuSelectNone

                mfX = moPCD.XDevToUser(fX, mlScale)
                mfY = moPCD.YDevToUser(fY, mlScale)

                If Not mbRealLine Then
                    mbRealLine = True
                    mfX1 = mfX
                    mfX2 = mfX
                    mfY1 = mfY
                    mfY2 = mfY

                    ' A support line starts at the click and runs horizontally to the right edge
                    ' of the plot area.
                    If moSettings.GraphType = enuGraphType.enuGraphTypeSupport Then
                        mfX2 = moPCD.XDevToUser(fOri_X + fWidth, mlScale)
                    End If
                End If
            End If

            MouseDown = nSelect <> enuSelect.enuSelectNone

            Selected = (nSelect <> enuSelect.enuSelectNone)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description,
                                                     ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Moves the dragged part and returns True while a drag is active. Without a drag it returns
    ''' False and changes nothing. The price magnet applies only to endpoint drags, not to moving
    ''' the whole line.
    ''' </summary>
    Public Overrides Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            Dim bMagnet As Boolean
            Dim fUserX As Single
            Dim fUserY As Single

            If Not mbMouseIn Or moPCD Is Nothing Or moDP Is Nothing Then Exit Function

            MouseMove = True
            bMagnet = moPCD.PriceMagnet And (mnSelect = enuSelect.enuSelectPoint1 Or mnSelect = enuSelect.enuSelectPoint2)

            ' The converted pointer position is read back from fUserX and fUserY below.
            moPCD.PointDevToUser(fX, fY, fUserX, fUserY, bMagnet, mlScale)

            Select Case mnSelect
                Case enuSelect.enuSelectPoint1
                    mfX1 = fUserX
                    mfY1 = fUserY

                    ' Support lines stay horizontal: both prices follow the dragged point and X2
                    ' stays pinned to the right edge, so dragging point 2 changes only the price.
                    If moSettings.GraphType = enuGraphType.enuGraphTypeSupport Then
                        mfY2 = mfY1
                        mfX2 = moPCD.XDevToUser(fOri_X + fWidth, mlScale)
                    End If

                Case enuSelect.enuSelectPoint2
                    mfX2 = fUserX
                    mfY2 = fUserY

                    If moSettings.GraphType = enuGraphType.enuGraphTypeSupport Then
                        mfY1 = mfY2
                        mfX2 = moPCD.XDevToUser(fOri_X + fWidth, mlScale)
                    End If

                ' Whole-line move by the pointer's change since the last event, which keeps the
                ' slope. For example, mfX 100 and fUserX 103 add 3 to both X values.
                Case enuSelect.enuSelectAll
                    mfX1 += (fUserX - mfX)
                    mfY1 += (fUserY - mfY)

                    mfX2 += (fUserX - mfX)
                    mfY2 += (fUserY - mfY)

            End Select

            mfX = fUserX
            mfY = fUserY

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description,
                                                     ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Ends a drag. It draws once with the XOR pen still active to undo the drag image, clears the
    ''' drag flag, rounds both X values with CInt, then draws again with the normal pen. CInt rounds
    ''' halves to even, so 12.5 becomes 12 and 13.5 becomes 14. GraphChange fires only if some
    ''' coordinate differs from the MouseDown copy, including changes caused by rounding.
    ''' </summary>
    Public Overrides Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            ' Without an active drag, MouseUp returns False and nothing is redrawn.
            If Not mbMouseIn Or moPCD Is Nothing Or moDP Is Nothing Then Exit Function

            Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)

            mbMouseIn = False

            mfX1 = CSng(CInt(mfX1))
            mfX2 = CSng(CInt(mfX2))

            Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)
            mnSelect = enuSelect.enuSelectNone

            If (mfX1Orig <> mfX1) Or (mfX2Orig <> mfX2) Or (mfY1Orig <> mfY1) Or (mfY2Orig <> mfY2) Then moPCD.GraphChange(Me)

            MouseUp = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description,
                                                     ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Shows the settings dialog modally and returns its SettingsChanged flag once it closes. The
    ''' title text goes through TL.
    ''' </summary>
    Public Overrides Function DoSettings(ByVal oParent As Object) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            Dim frmTemp As New frmTrendLineSet

            'Note: called to display the settings dialog. Return true if settings changed
            frmTemp.Initialize(Me, moPCD)
            frmTemp.Text = TL("TrendLine Settings")

            frmTemp.ShowDialog()

            ' The flag is read before Dispose, because the form should not be used after it is
            ' disposed.
            DoSettings = frmTemp.SettingsChanged
            frmTemp.Dispose()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description,
                                                     ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Decides whether the stored line falls outside a visible range, given the dates dMinX to
    ''' dMaxX and a rectangle from fX1, fY1 to fX2, fY2 in oDP's coordinates. If either endpoint is
    ''' in the rectangle, the line is current. Otherwise, when IntersectLineRect succeeds,
    ''' moSettings is rewritten from its tIL and tIS points, so this call changes the stored dates
    ''' and prices. A miss, or a segment with both endpoints outside, is outdated only when its
    ''' timeframe equals oDP's.
    ''' </summary>
    Public Overrides Function IsOutdated(ByVal oDP As COTDPBase, ByVal dMinX As Date, ByVal dMaxX As Date, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            Dim bP1InRect As Boolean
            Dim bP2InRect As Boolean

            Dim tIL As TypePoint
            Dim tIS As TypePoint

            Dim dTemp As Date
            Dim tP1_Orig As TypePoint
            Dim tP2_Orig As TypePoint
            Dim tMin As TypePoint
            Dim tMax As TypePoint

            ' The date range may arrive in either order; the swap makes dMinX the earlier date.
            If dMinX > dMaxX Then
                dTemp = dMinX
                dMinX = dMaxX
                dMaxX = dTemp
            End If

            ' tMin and tMax normalize the rectangle so its corners can be given in any order. For
            ' corners (50, 12) and (10, 8), this yields tMin (10, 8) and tMax (50, 12).
            tMin.dX = Math.Min(fX1, fX2)
            tMin.dY = Math.Min(fY1, fY2)

            tMax.dX = Math.Max(fX1, fX2)
            tMax.dY = Math.Max(fY1, fY2)

            With moSettings
                ' Either stored date outside the range, or a compression of zero or less, makes
                ' the line outdated at once.
                If .dX1 < dMinX Or .dX1 > dMaxX Or .dX2 < dMinX Or .dX2 > dMaxX Then
                    IsOutdated = True
                    Exit Function
                ElseIf .nCompression <= 0 Then
                    IsOutdated = True
                    Exit Function
                ' Across-timeframes lines are placed on oDP's own timeframe; other lines use the
                ' stored period and compression.
                ElseIf .bShowAcrossTimeframes Then
                    tP1_Orig.dX = oDP.ConvertDateToTBO(.dX1, oDP.Periodicity, oDP.Compression)
                    tP1_Orig.dY = .fY1

                    tP2_Orig.dX = oDP.ConvertDateToTBO(.dX2, oDP.Periodicity, oDP.Compression)
                    tP2_Orig.dY = .fY2
                Else
                    tP1_Orig.dX = oDP.ConvertDateToTBO(.dX1, .nPeriod, .nCompression)
                    tP1_Orig.dY = .fY1

                    tP2_Orig.dX = oDP.ConvertDateToTBO(.dX2, .nPeriod, .nCompression)
                    tP2_Orig.dY = .fY2
                End If

                bP1InRect = VelnoMex.modGraphUtils.PointInRect(tP1_Orig, tMin, tMax, True)
                bP2InRect = VelnoMex.modGraphUtils.PointInRect(tP2_Orig, tMin, tMax, True)

                If bP1InRect Or bP2InRect Then
                    IsOutdated = False
                    Exit Function
                ElseIf moSettings.GraphType = enuGraphType.enuGraphTypeSegment Then
                    If Not (bP1InRect Or bP2InRect) Then
                        If moSettings.nPeriod <> oDP.Periodicity OrElse moSettings.nCompression <> oDP.Compression Then
                            IsOutdated = False
                            Exit Function
                        Else
                            IsOutdated = True
                            Exit Function
                        End If
                    End If
                End If
            End With

            ' A miss is outdated only on the line's own timeframe; on any other timeframe it is
            ' kept.
            If Not VelnoMex.modGraphUtils.IntersectLineRect(tP1_Orig, tP2_Orig, tMin, tMax, tIL, tIS) Then
                If moSettings.nPeriod <> oDP.Periodicity OrElse moSettings.nCompression <> oDP.Compression Then
                    IsOutdated = False
                    Exit Function
                Else
                    IsOutdated = True
                    Exit Function
                End If
            Else
                ' The intersection X values are rounded with CInt before being converted back to
                ' dates, using the same timeframe choice as above.
                With moSettings
                    If .bShowAcrossTimeframes Then
                        .dX1 = oDP.ConvertTBOToDate(CInt(tIL.dX), oDP.Periodicity, oDP.Compression)
                        .fY1 = CSng(tIL.dY)

                        .dX2 = oDP.ConvertTBOToDate(CInt(tIS.dX), oDP.Periodicity, oDP.Compression)
                        .fY2 = CSng(tIS.dY)
                    Else
                        .dX1 = oDP.ConvertTBOToDate(CInt(tIL.dX), .nPeriod, .nCompression)
                        .fY1 = CSng(tIL.dY)

                        .dX2 = oDP.ConvertTBOToDate(CInt(tIS.dX), .nPeriod, .nCompression)
                        .fY2 = CSng(tIS.dY)
                    End If
                End With
            End If

            IsOutdated = False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description,
                                                     ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)

        End Try
    End Function
#End Region

#Region " Custom Methods "
    ''' <summary>
    ''' Copies only line colour, style, width and the across-timeframes flag from a defaults blob.
    ''' The period, compression, alert and endpoint fields of moSettings are left as they are.
    ''' </summary>
    Private Sub SetDefaultSettings(ByRef abySettings() As Byte)
        Dim oDef As New CDrawSettingsTrendline

        oDef.LoadFromBinary(abySettings)

        With moSettings
            .lColor = oDef.lColor
            .lLineStyle = oDef.lLineStyle
            .lLineWidth = oDef.lLineWidth

            .bShowAcrossTimeframes = oDef.bShowAcrossTimeframes
        End With
    End Sub

    ''' <summary>
    ''' Draws a 6 by 6 device-pixel box around each endpoint in a highlight colour derived from the
    ''' background. It uses a solid one-pixel pen, and the XOR pen during a drag. Support lines get
    ''' only the first box, because their second end is pinned to the plot edge. Style, width and
    ''' draw mode are saved and restored. moPCD must be set before this runs.
    ''' </summary>
    Private Sub DrawSelection()
        Dim fX1 As Single
        Dim fY1 As Single
        Dim fX2 As Single
        Dim fY2 As Single
        Dim nDrawMode As enuPCDDrawMode
        Dim nLineStyle As enuLineStyle
        Dim nLineWidth As Short

        fX1 = moPCD.XUserToDev(mfX1, mlScale)
        fY1 = moPCD.YUserToDev(mfY1, mlScale)

        fX2 = moPCD.XUserToDev(mfX2, mlScale)
        fY2 = moPCD.YUserToDev(mfY2, mlScale)

        nDrawMode = moPCD.DrawMode
        nLineStyle = moPCD.LineStyle
        nLineWidth = moPCD.LineWidth

        moPCD.DrawMode = CType(IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen), enuPCDDrawMode)
        moPCD.LineStyle = enuLineStyle.enuLineStyleSolid
        moPCD.LineWidth = 1
        moPCD.ForeColor = moSettings.lColor
        moPCD.DrawScale = 0

        moPCD.Line(CShort(enuLineFlags.B), fX1 - 3, fY1 - 3, fX1 + 3, fY1 + 3, modGraphUtils.HighLightColor(moPCD.BackColor))

        If moSettings.GraphType <> enuGraphType.enuGraphTypeSupport Then _
            moPCD.Line(CShort(enuLineFlags.B), fX2 - 3, fY2 - 3, fX2 + 3, fY2 + 3, modGraphUtils.HighLightColor(moPCD.BackColor))

        moPCD.LineStyle = nLineStyle
        moPCD.LineWidth = nLineWidth
        moPCD.DrawMode = nDrawMode
    End Sub

    ''' <summary>
    ''' Hit test in device pixels. The point must first lie in a bounding rectangle chosen by graph
    ''' type. Inside it, the box of point 1 wins over the box of point 2, and the line body is
    ''' tested last with PointOnLine and a tolerance of 4. Example: a segment from (100, 50) to
    ''' (200, 150) gives the rectangle 97 to 203 by 47 to 153. A click at (102, 52) is within 3 of
    ''' point 1 and returns point 1.
    ''' </summary>
    Private Function DoSelection(ByVal x As Single, ByVal y As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, Optional ByRef bBoxes As Boolean = True) As enuSelect
        Dim fX1 As Single
        Dim fY1 As Single

        Dim fX2 As Single
        Dim fY2 As Single
        Dim fMinX As Single
        Dim fMaxX As Single
        Dim fMinY As Single
        Dim fMaxY As Single

        DoSelection = enuSelect.enuSelectNone

        ' Before a line exists, any point counts as point 2, which MouseDown uses to start
        ' creation.
        If Not mbRealLine Then
            DoSelection = enuSelect.enuSelectPoint2
        Else
            fX1 = moPCD.XUserToDev(mfX1, mlScale)
            fY1 = moPCD.YUserToDev(mfY1, mlScale)

            fX2 = moPCD.XUserToDev(mfX2, mlScale)
            fY2 = moPCD.YUserToDev(mfY2, mlScale)

            Select Case moSettings.GraphType
                Case enuGraphType.enuGraphTypeSegment
                    fMinX = Math.Min(fX1, fX2) - 3
                    fMinY = Math.Min(fY1, fY2) - 3

                    fMaxX = Math.Max(fX1, fX2) + 3
                    fMaxY = Math.Max(fY1, fY2) + 3

                ' Support lines extend to the plot edge, so the rectangle runs from the points out
                ' to fOri_X + fWidth and fOri_Y + fHeight.
                Case enuGraphType.enuGraphTypeSupport
                    fMinX = Math.Min(fX1, fX2) - 3
                    fMinY = Math.Min(fY1, fY2) - 3

                    fMaxX = fOri_X + fWidth
                    fMaxY = fOri_Y + fHeight

                ' A ray's rectangle reaches from point 1 to the plot edge on whichever side point
                ' 2 lies, separately for X and Y. For example, with fX2 > fX1 it spans fX1 - 3 to
                ' fOri_X + fWidth.
                Case enuGraphType.enuGraphTypeRay
                    fMinX = CSng(IIf(fX2 > fX1, fX1 - 3, fOri_X))
                    fMaxX = CSng(IIf(fX2 > fX1, fOri_X + fWidth, fX1 + 3))

                    fMinY = CSng(IIf(fY2 > fY1, fY1 - 3, fOri_Y))
                    fMaxY = CSng(IIf(fY2 > fY1, fOri_Y + fHeight, fY1 + 3))

                ' An unbounded line accepts the whole plot area, leaving the decision to
                ' PointOnLine.
                Case enuGraphType.enuGraphTypeLine
                    fMinX = fOri_X
                    fMinY = fOri_Y

                    fMaxX = fOri_X + fWidth
                    fMaxY = fOri_Y + fHeight
            End Select

            ' Min and Max make the test hold whichever way round the rectangle's bounds came out.
            If x >= Math.Min(fMinX, fMaxX) And x <= Math.Max(fMinX, fMaxX) And _
                        y >= Math.Min(fMinY, fMaxY) And y <= Math.Max(fMinY, fMaxY) _
            Then
                If bBoxes And Math.Abs(x - fX1) <= 3 And Math.Abs(y - fY1) <= 3 Then
                    DoSelection = enuSelect.enuSelectPoint1
                ElseIf bBoxes And Math.Abs(x - fX2) <= 3 And Math.Abs(y - fY2) <= 3 Then
                    DoSelection = enuSelect.enuSelectPoint2
                ElseIf PointOnLine(x, y, fX1, fY1, fX2, fY2, 4) Then
                    DoSelection = enuSelect.enuSelectAll
                End If
            End If
        End If
    End Function
#End Region

#Region " Trend Line - Specific Methods  "
    ''' <summary>
    ''' Template name stored in moSettings; only the getter is wrapped in the error handler.
    ''' </summary>
    Public Property Template As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Template = moSettings.sTemplate

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description,
                                                     ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)

            End Try
        End Get

        Set(ByVal Value As String)
            moSettings.sTemplate = Value
        End Set
    End Property
#End Region

#End Region

    Public Sub New()
        MyBase.New()
        ' Created here rather than in Initialize, so properties and SetSettings work on a graph
        ' that has no picture or data yet.
        moSettings = New CDrawSettingsTrendline()
        ' InitTexture loads the alert texture while the handle is -1.
        mlAlertTexture = -1
    End Sub

End Class
