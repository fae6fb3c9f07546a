' Builds and draws chart overlays for stored pattern results on one data series. At Initialize,
' InitializePatternPlots runs only when the strength setting is non-zero. For each enabled pattern
' it loads the results in the configured date range, creates a system plot for each result that
' qualifies, and files an assistant entry under the record where that result ends.
' InitializePivotsPlot can also build a polyline through alternating high and low pivots. Draw
' maps the visible record range through the visibility settings and then draws forming patterns,
' formed patterns, assistant bullets with the selected description, and finally the pivot line.
' The mouse handlers hit-test the bullets through CheckForSelection, which records the hovered
' entry in moActivePattern and flags it so the next draw highlights it; PatternPlotSettings must
' be assigned before Initialize, and Terminate terminates every system plot it created.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Acts both as a graph, through CGraphBase, that the picture draws and hit-tests, and as the
''' IOTGraphManager for the system plots it creates, since SetupSystemPlot passes Me to them as
''' their manager.
''' </summary>
Public Class CPatternPlotManager
    Inherits CGraphBase
    Implements IOTGraphManager

    '**************************************************************************************'
    'CPatternPlotManager class coordinates the plotting of the results of patterns from a '
    'saved Pattern List.                                                                   '
    '**************************************************************************************'

#Region "TypeDefs, Enums, and Constants"
    ''' <summary>
    ''' Chosen separately for patterns and for assistant bullets. Draw turns it into the first
    ''' record drawn: None starts past nEndRec so nothing is drawn, RightEdge starts nRightEdge
    ''' records before the end, and All and MostRecent start at nStartRec. MostRecent is then
    ''' filtered further to one occurrence per pattern name and term.
    ''' </summary>
    Public Enum enuPatternVisibility As Integer
        enuPatternVisibilityNone = 0
        enuPatternVisibilityMostRecent = 1
        enuPatternVisibilityRightEdge = 2
        enuPatternVisibilityAll = 3
    End Enum

    ''' <summary>
    ''' The values are single bits, so the combined term, 7, is the sum of short (1), medium (2) and
    ''' long (4). InitializePatternPlots forces the combined value for custom patterns under CPRM5
    ''' and in designer mode before checking a result's length with CPatternUtils.WithinTerm.
    ''' </summary>
    Public Enum enuPatternTerm As Integer
        enuPatternTermOff = 0
        enuPatternTermShort = 1
        enuPatternTermMedium = 2
        enuPatternTermLong = 4
        enuPatternTermSML = 7
    End Enum

    ''' <summary>
    ''' One entry per accepted pattern result, filed in matAssistantInfo under the record where the
    ''' result ends. It carries what the bullet, the hit test and the description text need, plus
    ''' the system plot that holds the drawn pattern.
    ''' </summary>
    Friend Structure TypeAssistantInfo
        Friend sPatternName As String
        Friend sPatternKey As String
        Friend sPatternDesc As String
        ''' <summary>
        ''' Only entries of the formed type get bullets and are hit-tested; forming and expired
        ''' entries are drawn only by DrawFormingPatterns.
        ''' </summary>
        Friend nPatternType As CPatternBase.enuPatternType
        Friend nStrength As enuPatternPower
        ''' <summary>
        ''' -1 for long results, whose price is the end record's low; every other result gets -4 and
        ''' the end record's high. The value decides on which side of fPrice the bullet is drawn.
        ''' </summary>
        Friend nDirection As enuPatternDirection
        Friend nTerm As enuPatternTerm
        Friend dStartDate As Date
        Friend dEndDate As Date
        Friend nStartRec As Integer
        Friend nFormRec As Integer
        Friend nEndRec As Integer
        ''' <summary>
        ''' TBO of the end record, from moDP.TBO(nEndRec). Bullets are placed at this X, and
        ''' FindCloseOccurrance ignores entries where it is not greater than zero.
        ''' </summary>
        Friend nEndTBO As Integer
        Friend fPrice As Single
        ''' <summary>
        ''' Set by CheckForSelection on the entry under the mouse and cleared at the start of the
        ''' next check; DrawAssistants uses it to switch to the selected texture.
        ''' </summary>
        Friend bSelected As Boolean
        Friend oPlot As CSystemPlotExBase
    End Structure

    ''' <summary>
    ''' Supplied through PatternPlotSettings before Initialize. Initialize builds pattern plots only
    ''' when nStrength is non-zero and pivots only when nPivotTerm is not none, and Draw reads the
    ''' visibility fields on every pass.
    ''' </summary>
    Friend Structure TypePatternPlotSettings
        Friend sProfileName As String
        Friend dStartDate As Date                                  'patterns between start-end date
        Friend dEndDate As Date                                    'will be plotted. 
        Friend nStrength As enuPatternPower                        'strength of patterns to plot.
        Friend sPatternName As String                              'name of patterns to plot (or all)
        Friend sPatternKey As String                               'key of patterns to plot (or all)
        Friend oIndicatorLib As CIndicatorLibBase                  'indicator library for setup
        Friend atPatternsToPlot() As CPatternSettings              'Array of patterns to plot.
        Friend oDisplaySettings As INSDisplaySettings              'display settings for the pattern plots.
        Friend nAssistantVisibility As enuPatternVisibility        'when to display assistants.
        Friend nPatternVisibility As enuPatternVisibility          'when to display patterns.
        Friend nRightEdge As Integer                               'how many tbos from right edge to show items.
        Friend nPivotTerm As enuTerm                               'off, short, med, long...
        Friend bDisplayForming As Boolean                          'whether to display forming patterns.
        Friend nAssistantTextColor As Integer                      'assistant text color
        Friend oResults As CPatternResults                         'pattern results for pattern plotting.
    End Structure
#End Region

#Region "Properties"
    Private moGraphManager As IOTGraphManager
    Private moPicture As IOTPicture
    Private mtPlotSettings As TypePatternPlotSettings
    ''' <summary>
    ''' The assistant currently under the mouse, with its record and inner index. It is replaced by
    ''' a fresh instance when the hover is lost, and GetTag and SetTag expose it.
    ''' </summary>
    Private moActivePattern As CActivePattern
    ''' <summary>
    ''' Jagged array sized to the series' record count. The outer index is the record where a result
    ''' ends, and the inner array holds every accepted result ending there, in load order; a record
    ''' with no results keeps Nothing.
    ''' </summary>
    Private matAssistantInfo()() As TypeAssistantInfo
    ''' <summary>
    ''' Polyline of pivot points. It stays Nothing when pivots are off or there is no data, and
    ''' DrawPivotPoints then draws nothing.
    ''' </summary>
    Private moPivotPlot As CSystemPlotBase

    ''' <summary>
    ''' Paths are relative to AppPath. InitializeTextures loads the three sprite sheets once, and
    ''' SetupAssistants picks one on each draw according to bar width.
    ''' </summary>
    Private Const ASSISTANT_BITMAPPATH_SMALL As String = "\Textures\AssistantBullets_Small.bmp"
    Private Const ASSISTANT_BITMAPPATH_MEDIUM As String = "\Textures\AssistantBullets_Medium.bmp"
    Private Const ASSISTANT_BITMAPPATH_LARGE As String = "\Textures\AssistantBullets_Large.bmp"
    ''' <summary>
    ''' Size passed to LoadTexture; half of it, 16, becomes the drawn bullet size in device units.
    ''' </summary>
    Private Const ASSISTANT_BITMAP_SIZE As Short = 32

    ''' <summary>
    ''' Scale index passed to every device/user coordinate conversion in the hit tests and bullet
    ''' drawing; set through GraphScale.
    ''' </summary>
    Private mnScale As Integer
    Private mnChartZone As enuPCDChartZone

    Private msBitmapPath As String
    ''' <summary>
    ''' SetupAssistants fills these at the start of each DrawAssistants. The hit tests in
    ''' CheckForSelection reuse the values left by the last draw, and the values are zero before the
    ''' first draw.
    ''' </summary>
    Private mnBitmapSize As Short
    Private mnBulletSize As Short
    Private mnYOffset As Short
    Private mnTextureIDSmall As Integer
    Private mnTextureIDMedium As Integer
    Private mnTextureIDLarge As Integer
    ''' <summary>
    ''' Texture ID chosen by SetupAssistants from the three loaded IDs above.
    ''' </summary>
    Private mnTextureID As Integer

    ''' <summary>
    ''' Result of the latest hit test: True when that mouse event activated an assistant or cleared
    ''' one; the mouse handlers return it.
    ''' </summary>
    Private mbSelected As Boolean
#End Region

#Region "IOTGraph Interface Properties and Methods"
    ''' <summary>
    ''' Gives a child graph this picture, this manager and the current data series, after writing
    ''' the chart zone into the child's GraphScale. The Catch runs only when FilterNativeException
    ''' accepts the exception, and the same holds for every handler in this class; exceptions the
    ''' filter rejects propagate to the caller.
    ''' </summary>
    Public Sub AddGraph(ByVal oGraph As IOTGraph, ByVal nChartZone As enuPCDChartZone) Implements IOTGraphManager.AddGraph
        Dim sNativeSig As String = String.Empty

        Try
            oGraph.GraphScale = nChartZone
            oGraph.Initialize(moPicture, Me, moDP)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
        End Try
    End Sub

    Public ReadOnly Property OTPicture() As IOTPicture Implements IOTGraphManager.OTPicture
        Get
            Dim sNativeSig As String = String.Empty

            Try
                ' Nothing before Initialize and after Terminate.
                OTPicture = moPicture
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
            End Try
        End Get
    End Property

    Public Function CreateSystemPlot(ByVal oDP As IOTDP, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sCaption As String, ByVal sName As String, ByVal nPlotType As enuPlotType, ByVal sProgId As String, ByVal oChild As Object) As IOTSystemPlotEx Implements IOTGraphManager.CreateSystemPlot
        Dim sNativeSig As String = String.Empty

        Try
            Throw New System.NotImplementedException("IOTGraphManager_CreateSystemPlot: not implemented.")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
        End Try
    End Function

    Public Sub DeleteSystemPlot(ByVal oSystemPlot As IOTSystemPlotEx) Implements IOTGraphManager.DeleteSystemPlot
        Dim sNativeSig As String = String.Empty

        Try
            Throw New System.NotImplementedException("IOTGraphManager_DeleteSystemPlot: not implemented.")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
        End Try
    End Sub

    Public Property GraphMode() As enuPCDGraphMode Implements IOTGraphManager.GraphMode
        Get
            Dim sNativeSig As String = String.Empty

            Try
                Throw New System.NotImplementedException("IOTGraphManager_GraphMode: not implemented.")
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
            End Try
        End Get
        Set(ByVal Value As enuPCDGraphMode)
            Throw New System.NotImplementedException("IOTGraphManager_GraphMode: not implemented.")
        End Set
    End Property

    Public ReadOnly Property SelectedGraph() As IOTGraph Implements IOTGraphManager.SelectedGraph
        Get
            Dim sNativeSig As String = String.Empty

            Try
                Throw New System.NotImplementedException("IOTGraphManager_SelectedGraph: not implemented.")
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
            End Try
        End Get
    End Property

    Public Sub DeleteGraph(ByRef oGraph As Object) Implements IOTGraphManager.DeleteGraph
        Dim sNativeSig As String = String.Empty

        Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
        End Try
    End Sub

    Public Function DoubleClick(ByVal fX As Single, ByVal fY As Single) As Boolean Implements IOTGraphManager.DoubleClick
        Dim sNativeSig As String = String.Empty

        Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
        End Try
    End Function

    Public Function KeyDown(ByVal nKeyCode As Short, ByVal nShift As enuKeyMasks) As Boolean Implements IOTGraphManager.KeyDown
        Dim sNativeSig As String = String.Empty

        Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
        End Try
    End Function

    Public Overloads Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean Implements IOTGraphManager.MouseDown
        Dim sNativeSig As String = String.Empty

        Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
        End Try
    End Function

    Public Overloads Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean Implements IOTGraphManager.MouseMove
        Dim sNativeSig As String = String.Empty

        Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
        End Try
    End Function

    Public Overloads Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean Implements IOTGraphManager.MouseUp
        Dim sNativeSig As String = String.Empty

        Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
        End Try
    End Function
#End Region

#Region "IOTGraph Interface and Abstract Class Properties and Methods"
    ''' <summary>
    ''' Stores the picture, the owning manager and the data series, then builds the pattern plots
    ''' and the pivot plot. PatternPlotSettings must already be set, because both builders read it
    ''' here.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As COTDPBase)
        Dim sNativeSig As String = String.Empty

        Try
            moPicture = oPicture
            moGraphManager = oGraphManager

            moDP = oDP

            ' A fresh active pattern with nothing selected. CheckForSelection and
            ' DrawAssistantText read it, so it is created before the early exit below.
            moActivePattern = New CActivePattern

            ' Without a data series matAssistantInfo stays Nothing and moPivotPlot is not built,
            ' so Draw draws nothing.
            If moDP Is Nothing Then Exit Sub

            ' A zero strength leaves matAssistantInfo Nothing, so no patterns or bullets are
            ' drawn.
            If mtPlotSettings.nStrength <> 0 Then InitializePatternPlots()

            ' Runs whatever the strength; it returns early by itself when the pivot term is none.
            InitializePivotsPlot()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
        End Try
    End Sub

    ''' <summary>
    ''' Terminates the system plot of every stored assistant entry and the pivot plot, then drops
    ''' all references. After that IsEmpty reports True and Draw exits on the missing picture.
    ''' </summary>
    Public Overrides Sub Terminate()
        Dim sNativeSig As String = String.Empty
        Dim i As Integer = 0
        Dim j As Integer = 0

        Try
            If Not matAssistantInfo Is Nothing Then
                For i = 0 To matAssistantInfo.Length - 1
                    If Not matAssistantInfo(i) Is Nothing Then
                        For j = 0 To matAssistantInfo(i).Length - 1
                            ' Each entry holds the system plot that AddPatternPlot created for it.
                            matAssistantInfo(i)(j).oPlot.Terminate(False)
                        Next j
                    End If
                Next i
            End If

            If Not moPivotPlot Is Nothing Then
                ' The pivot plot is held as CSystemPlotBase but terminated through
                ' CSystemPlotExBase, the type SetupSystemPlot creates.
                CType(moPivotPlot, CSystemPlotExBase).Terminate(False)
                moPivotPlot = Nothing
            End If

            ' With moDP and matAssistantInfo cleared, CheckForSelection exits at once.
            moDP = Nothing
            moPicture = Nothing
            moGraphManager = Nothing
            matAssistantInfo = Nothing
            moActivePattern = Nothing
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
        End Try
    End Sub

    ''' <summary>
    ''' Example: a series whose symbol is XYZ gives "PatternPlotManager: XYZ"; without a series only
    ''' the prefix is returned.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sNativeSig As String = String.Empty
            Dim sName As String

            Try
                sName = "PatternPlotManager: "
                If moDP IsNot Nothing Then sName += CType(moDP, CNSDPBase).Symbol

                Name = sName
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Only the chart-zone property is supported. Any other ID raises ApplicationException, which
    ''' reaches the caller unless FilterNativeException accepts it, in which case the function
    ''' returns Nothing.
    ''' </summary>
    Public Overrides Function GetProperties(ByVal nPropID As Short) As Object
        Dim sNativeSig As String = String.Empty

        Try
            Select Case CType(nPropID, enuGraphProp)
                Case enuGraphProp.enuGraphPropChartZone
                    GetProperties = mnChartZone
                Case Else
                    Throw New ApplicationException("Invalid signal property: " & CType(nPropID, enuGraphProp).ToString)
            End Select
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
        End Try
    End Function

    ''' <summary>
    ''' Mirrors GetProperties: only the chart zone is stored, and the value must convert to
    ''' enuPCDChartZone.
    ''' </summary>
    Public Overrides Sub SetProperties(ByVal nPropID As Short, ByVal Value As Object)
        Dim sNativeSig As String = String.Empty

        Try
            Select Case CType(nPropID, enuGraphProp)
                Case enuGraphProp.enuGraphPropChartZone
                    mnChartZone = CType(Value, enuPCDChartZone)
                Case Else
                    Throw New ApplicationException("Invalid signal property: " & CType(nPropID, enuGraphProp).ToString)
            End Select
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
        End Try
    End Sub

    ''' <summary>
    ''' The value set here becomes mnScale, the scale used by every coordinate conversion in the hit
    ''' tests and in bullet and text placement.
    ''' </summary>
    Public Overrides Property GraphScale() As Integer
        Get
            Dim sNativeSig As String = String.Empty

            Try
                GraphScale = mnScale
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnScale = Value
        End Set
    End Property

    ''' <summary>
    ''' Hands out the active pattern object itself. SetTag accepts only a CActivePattern and
    ''' replaces it, so the next CheckForSelection clears the flag of the entry that object records.
    ''' </summary>
    Public Overrides Function GetTag() As Object
        Dim sNativeSig As String = String.Empty

        Try
            GetTag = moActivePattern
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
        End Try
    End Function

    Public Overrides Sub SetTag(ByVal oTag As Object)
        Dim sNativeSig As String = String.Empty

        Try
            moActivePattern = CType(oTag, CActivePattern)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property Type() As enuGraphType
        Get
            Dim sNativeSig As String = String.Empty

            Try
                ' Always reports the pattern-assistant graph type.
                Type = enuGraphType.enuGraphTypePatternAssistant
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The mouse handlers set it from the latest hit test; the setter only stores the value.
    ''' </summary>
    Public Overrides Property Selected() As Boolean
        Get
            Dim sNativeSig As String = String.Empty

            Try
                Selected = mbSelected
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbSelected = Value
        End Set
    End Property

    Public Overrides Function GetSettings() As Byte()
        Dim sNativeSig As String = String.Empty

        Try
            GetSettings = Nothing
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
        End Try
    End Function

    Public Overrides Sub SetSettings(ByVal oSettings() As Byte)
        Dim sNativeSig As String = String.Empty

        Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
        End Try
    End Sub

#End Region

#Region "Overridable CGraphBase Interface Properties and Methods"

    ''' <summary>
    ''' Assigning copies the whole structure, because it is a value type, so later edits to the
    ''' caller's copy have no effect until it is assigned again. Array and object fields inside the
    ''' copy still refer to the same objects.
    ''' </summary>
    Friend Property PatternPlotSettings() As TypePatternPlotSettings
        Get
            Return mtPlotSettings
        End Get
        Set(ByVal value As TypePatternPlotSettings)
            mtPlotSettings = value
        End Set
    End Property

    ''' <summary>
    ''' Depends only on the data series: True before Initialize, after Terminate, or when Initialize
    ''' received none, even if no pattern results were found.
    ''' </summary>
    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            'Returns whether the Graph has anything to plot
            Dim sNativeSig As String = String.Empty

            Try
                IsEmpty = (moDP Is Nothing)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Draws in a fixed order so later layers cover earlier ones: forming patterns, formed
    ''' patterns, assistant bullets with the selected description, then the pivot line. nStartRec
    ''' and nEndRec are the visible records, and nEndRec is clipped to the last slot of
    ''' matAssistantInfo.
    ''' </summary>
    Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        ' Static locals in an instance method are kept per instance in Visual Basic, so this flag
        ' stops only this object from re-entering Draw. The inner Finally clears it even when a
        ' draw step throws.
        Static mbInDraw As Boolean
        Dim sNativeSig As String = String.Empty
        Dim nBulletRecent As Integer
        Dim nPatternRecent As Integer

        Try
            'check if we're in the draw routine and exit if re-entrant.
            If moPicture Is Nothing Then Exit Sub
            If mbInDraw = True Then Exit Sub

            Try
                mbInDraw = True

                ' With no assistant array, or an empty one, only the pivot line is drawn.
                If Not matAssistantInfo Is Nothing Then
                    If matAssistantInfo.Length > 0 Then
                        'make sure we aren't trying to plot past the size of assistant array.
                        If nEndRec > matAssistantInfo.Length - 1 Then nEndRec = matAssistantInfo.Length - 1

                        'display range for patterns on
                        'most recent - display all recent patterns on most recent generation
                        'off - don't display patterns
                        'right edge - display pattern on the right edge of the graph
                        'all - display all patterns in range.
                        Select Case mtPlotSettings.nPatternVisibility
                            Case enuPatternVisibility.enuPatternVisibilityNone
                                ' Starting one past nEndRec makes the record loops in
                                ' DrawFormedPatterns run zero times.
                                nPatternRecent = nEndRec + 1
                            Case enuPatternVisibility.enuPatternVisibilityRightEdge
                                ' Example: nEndRec 100 and nRightEdge 5 give 96, so records 96 to
                                ' 100 are drawn; a start before nStartRec is raised to nStartRec.
                                nPatternRecent = nEndRec - mtPlotSettings.nRightEdge + 1
                                If nPatternRecent < nStartRec Then nPatternRecent = nStartRec
                            Case enuPatternVisibility.enuPatternVisibilityAll
                                nPatternRecent = nStartRec
                            Case enuPatternVisibility.enuPatternVisibilityMostRecent
                                ' MostRecent uses the whole visible range here; the per-pattern
                                ' filtering happens inside the draw routines.
                                nPatternRecent = nStartRec
                        End Select

                        'display range for assistants on
                        'most recent - display all recent assistants on most recent generation
                        'off - don't display assistants
                        'right edge - display assistants on the right edge of the graph
                        'all - display all assistants in range.
                        Select Case mtPlotSettings.nAssistantVisibility
                            Case enuPatternVisibility.enuPatternVisibilityNone
                                ' Same mapping as for patterns, applied to the bullets and the
                                ' selected description; with None the bullet loops in
                                ' DrawAssistants run zero times.
                                nBulletRecent = nEndRec + 1
                            Case enuPatternVisibility.enuPatternVisibilityRightEdge
                                nBulletRecent = nEndRec - mtPlotSettings.nRightEdge + 1
                                If nBulletRecent < nStartRec Then nBulletRecent = nStartRec
                            Case enuPatternVisibility.enuPatternVisibilityAll
                                nBulletRecent = nStartRec
                            Case enuPatternVisibility.enuPatternVisibilityMostRecent
                                nBulletRecent = nStartRec
                        End Select

                        'make adjustments for specific graph settings if only showing
                        'one pattern (i.e. from signal window to graph).
                        If mtPlotSettings.sPatternKey.Length > 0 Then
                            ' When one pattern key is being plotted, both ranges widen to the full
                            ' visible range regardless of the visibility settings.
                            nPatternRecent = nStartRec
                            nBulletRecent = nStartRec
                        End If

                        'draw forming patterns
                        Call DrawFormingPatterns(fOri_X, fOri_Y, fWidth, fHeight, nStartRec, nEndRec)

                        'draw formed patterns
                        Call DrawFormedPatterns(fOri_X, fOri_Y, fWidth, fHeight, nPatternRecent, nStartRec, nEndRec)

                        'draw bullets on top
                        Call DrawAssistants(fOri_X, fOri_Y, fWidth, fHeight, nBulletRecent, nStartRec, nEndRec)

                    End If
                End If

                'Draw Pivot Points if enabled
                Call DrawPivotPoints(fOri_X, fOri_Y, fWidth, fHeight, nStartRec, nEndRec)
            Finally
                mbInDraw = False
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
        End Try
    End Sub

    ''' <summary>
    ''' Hover test. It returns True when CheckForSelection activated an assistant or dropped a
    ''' previously active one, which the caller can use as a signal to redraw; mbSelected keeps the
    ''' same value.
    ''' </summary>
    Public Overrides Function MouseMove(ByVal Button As enuMouseButtons, ByVal Shift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sNativeSig As String = String.Empty

        Try
            'is moused over
            If CheckForSelection(fX, fY, True) = True Then
                mbSelected = True
            Else
                mbSelected = False
            End If

            MouseMove = mbSelected
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
        End Try
    End Function

    ''' <summary>
    ''' Press and release run the same check as hover, so a click re-selects whatever assistant is
    ''' under the pointer.
    ''' </summary>
    Public Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal Shift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sNativeSig As String = String.Empty

        Try
            'check if bullet or name of pattern mouse was over.
            If CheckForSelection(fX, fY, False) = True Then
                mbSelected = True
            Else
                mbSelected = False
            End If

            MouseDown = mbSelected
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
        End Try
    End Function

    Public Overrides Function MouseUp(ByVal Button As enuMouseButtons, ByVal Shift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sNativeSig As String = String.Empty

        Try
            'check if bullet or name of pattern mouse was over.
            If CheckForSelection(fX, fY, False) = True Then
                mbSelected = True
            Else
                mbSelected = False
            End If

            MouseUp = mbSelected
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
        End Try
    End Function

#End Region ' Overridable CGraphBase Interface Properties and Methods

#Region "Internal Methods"
    ''' <summary>
    ''' For each pattern to plot, it loads the stored results and filters each one by authorization,
    ''' enabled state, record positions and term. It then creates a system plot and an assistant
    ''' entry for each result that remains. It exits without touching matAssistantInfo when there is
    ''' no data series or pattern list.
    ''' </summary>
    Private Sub InitializePatternPlots()
        Dim nThisPattern As Integer
        Dim nStartDateRec As Integer
        Dim nEndDateRec As Integer
        Dim nFormDateRec As Integer
        Dim nPatternTerm As enuPatternTerm
        Dim fPrice As Single
        Dim nDirection As enuPatternDirection
        Dim nLastAssistRec As Integer
        Dim oSystemPlot As CSystemPlotBase
        Dim bEnabled As Boolean
        Dim oPatternSettings As CPatternSettings
        Dim oSubPatternSettings As CSubPatternSettings
        Dim oPattern As CPatternBase
        Dim atResults() As CPatternBase.TypePatternResult
        Dim oPlottable As CPlottableBase
        Dim sPattern As String
        Dim tResult As CPatternBase.TypePatternResult

        If moDP Is Nothing Then Exit Sub
        If mtPlotSettings.atPatternsToPlot Is Nothing Then Exit Sub

        Call InitializeTextures()

        ' One slot per record, so an entry can be filed by its end record. Preserve keeps entries
        ' already present, and a series with no records yields an empty array.
        ReDim Preserve matAssistantInfo(0 To CType(moDP, CNSDPBase).NumRec - 1)

        'step 1:    Find all pattern start/end's in the date range specified.
        For nThisPattern = 0 To mtPlotSettings.atPatternsToPlot.Length - 1
            oPatternSettings = mtPlotSettings.atPatternsToPlot(nThisPattern)
            If Not oPatternSettings Is Nothing Then
                oPlottable = oPatternSettings.oPlotInfo.Plottable
                oPattern = CType(oPlottable, CPatternBase)

                ' Disabled patterns are still processed in designer mode, that is, when a single
                ' pattern key is set.
                If oPatternSettings.bEnabled = True OrElse mtPlotSettings.sPatternKey.Length > 0 Then

                    '69854
                    If oPattern.CPRM3 = True Then
                        ' CPRM3 patterns need the CPRM3 authorization and all others need
                        ' authorization for their library ID; an unauthorized pattern is skipped
                        ' with all its results.
                        If goSecurity.AuthorizedCPRM3 = False Then Continue For
                    Else
                        If goSecurity.AuthorizedSystem(CType(oPattern, CPlottableBase).LibraryID) = False Then Continue For
                    End If

                    'step 1:    Find all pattern start/end's in the date range specified.
                    atResults = LoadResults(IIf(oPatternSettings.bCustom = True, oPattern.CustomName, oPattern.UniqueID), oPatternSettings.Pattern.Custom, moDP)
                    ' Custom patterns are loaded by their custom name and others by unique ID;
                    ' Nothing or an empty array means there are no stored results to plot.
                    If Not atResults Is Nothing Then
                        If atResults.Length > 0 Then
                            For Each tResult In atResults

                                ' The term and enabled state come from one of three sources.
                                ' Custom patterns under CPRM5 accept every term. CPRM3 patterns
                                ' use the sub-pattern whose code is derived from the result key.
                                ' All others use the pattern's own term setting and are always
                                ' enabled.
                                If goSecurity.AuthorizedCPRM5 = True AndAlso oPatternSettings.bCustom = True Then
                                    nPatternTerm = enuPatternTerm.enuPatternTermSML
                                    bEnabled = True
                                ElseIf goSecurity.AuthorizedCPRM3 = True AndAlso oPattern.CPRM3 = True Then
                                    'get custom code if cprm3.
                                    sPattern = oPattern.GetPatternCodeFromKey(tResult.sPatternKey)
                                    oSubPatternSettings = oPatternSettings.colSubPatterns(sPattern)
                                    bEnabled = oSubPatternSettings.Enabled
                                    nPatternTerm = oSubPatternSettings.PatternTerm
                                Else
                                    'if hardstate, show only short term...
                                    nPatternTerm = oPatternSettings.nPatternTerm
                                    bEnabled = True
                                End If

                                'override for designer plotting.
                                If mtPlotSettings.sPatternKey.Length > 0 Then
                                    ' In designer mode only the result whose key equals the
                                    ' requested key stays enabled, and its length is accepted for
                                    ' any term.
                                    nPatternTerm = enuPatternTerm.enuPatternTermSML
                                    bEnabled = tResult.sPatternKey = mtPlotSettings.sPatternKey
                                End If

                                'find the start/end/form rec.
                                nStartDateRec = CType(moDP, CNSDPBase).FindRecordByDate(tResult.dStartDate)
                                nFormDateRec = CType(moDP, CNSDPBase).FindRecordByDate(tResult.dFormDate)
                                nEndDateRec = CType(moDP, CNSDPBase).FindRecordByDate(tResult.dEndDate)

                                'if start date is in range
                                'if form date is in range
                                'if end date is the most recent.
                                If bEnabled = True Then
                                    ' Accepted results satisfy start <= form <= end. Example:
                                    ' start 40, form 50, end 55 passes, and WithinTerm is asked
                                    ' about a length of 15 records; form 60 with end 55 is
                                    ' rejected.
                                    If nStartDateRec >= 0 AndAlso _
                                       nFormDateRec >= nStartDateRec AndAlso _
                                       nFormDateRec <= nEndDateRec AndAlso _
                                       nEndDateRec >= nStartDateRec Then
                                        If CPatternUtils.WithinTerm(nEndDateRec - nStartDateRec, nPatternTerm) = True Then
                                            'generate plot info (but no data).
                                            nLastAssistRec = moDP.TBO(nEndDateRec)
                                            ' Long results anchor the bullet at the end record's
                                            ' low with direction -1; all other directions use the
                                            ' high and -4.
                                            If tResult.nDirection = CPatternBase.enuSignalSign.enuLong Then
                                                fPrice = CType(moDP, CNSDPBase).Low(nEndDateRec)
                                                nDirection = -1
                                            Else
                                                fPrice = CType(moDP, CNSDPBase).High(nEndDateRec)
                                                nDirection = -4
                                            End If

                                            ' The plot is built before the description is
                                            ' replaced, so the custom name reaches only the
                                            ' assistant entry. tResult is a copy of the array
                                            ' element, so atResults itself is unchanged.
                                            oSystemPlot = AddPatternPlot(oPattern, tResult, nStartDateRec, nEndDateRec)

                                            If Not oPattern.CustomName Is Nothing Then
                                                If oPattern.CustomName.Length > 0 Then tResult.sDescription = oPattern.CustomName
                                            End If

                                            'add the assistant information to the assistant plot info array
                                            Call AddAssistant(tResult, nPatternTerm, nDirection, nStartDateRec, nFormDateRec, nEndDateRec, nLastAssistRec, fPrice, oSystemPlot)
                                        End If
                                    End If
                                End If
                            Next tResult
                        End If
                    End If
                End If
            End If
        Next nThisPattern
    End Sub

    ''' <summary>
    ''' Loads the three bullet sprite sheets from AppPath. Every call uses size 32 and passes
    ''' magenta's Win32 value, with its top byte set to FF, as the colour argument; the IDs are only
    ''' chosen later, by SetupAssistants.
    ''' </summary>
    Private Sub InitializeTextures()
        'load assistant textures
        mnTextureIDSmall = moPicture.LoadTexture(AppPath & ASSISTANT_BITMAPPATH_SMALL, ASSISTANT_BITMAP_SIZE, System.Drawing.ColorTranslator.ToWin32(System.Drawing.Color.Magenta) Or &HFF000000)
        mnTextureIDMedium = moPicture.LoadTexture(AppPath & ASSISTANT_BITMAPPATH_MEDIUM, ASSISTANT_BITMAP_SIZE, System.Drawing.ColorTranslator.ToWin32(System.Drawing.Color.Magenta) Or &HFF000000)
        mnTextureIDLarge = moPicture.LoadTexture(AppPath & ASSISTANT_BITMAPPATH_LARGE, ASSISTANT_BITMAP_SIZE, System.Drawing.ColorTranslator.ToWin32(System.Drawing.Color.Magenta) Or &HFF000000)
    End Sub

    Private Function LoadResults(ByVal sPatternName As String, ByVal bCustom As Boolean, ByVal oDP As CNSDPBase) As CPatternBase.TypePatternResult()
        ' Forwards the configured date range and strength, plus the series' symbol, country,
        ' exchange, symbol type, periodicity and compression, to CPatternResults.LoadResults.
        LoadResults = mtPlotSettings.oResults.LoadResults(sPatternName, bCustom, mtPlotSettings.dStartDate, mtPlotSettings.dEndDate, mtPlotSettings.nStrength, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType, oDP.Periodicity, oDP.Compression)
    End Function

    ''' <summary>
    ''' Builds the line-style key from a prefix and the pattern's identity. Example: a CPRM3 pattern
    ''' with unique ID P1 gives "CPRM3_Patterns_P1", and a custom one named Mine gives
    ''' "Custom_Patterns_Mine". The line styles are loaded onto the pattern before
    ''' PlotSpecificPattern fills the new plot for records nStartRec to nEndRec.
    ''' </summary>
    Private Function AddPatternPlot(ByVal oPattern As CPatternBase, ByVal tResult As CPatternBase.TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer) As CSystemPlotBase
        Dim oSystemPlot As CSystemPlotBase
        Dim sPtrnName As String
        Dim sName As String = ""

        If oPattern.Custom = True Then
            sName = "Custom_"
            sPtrnName = oPattern.CustomName
        Else
            If oPattern.CPRM3 = True Then sName = "CPRM3_"
            sPtrnName = oPattern.UniqueID
        End If

        sName = sName & "Patterns_"

        ' The graph name uses CustomName for every pattern, together with the result key and start
        ' date.
        oSystemPlot = SetupSystemPlot(oPattern.CustomName, tResult.sPatternKey, tResult.dStartDate, "CAssistantManager", moDP)

        'load linestyles, red dot and blue dot from systemplot first.
        CPlottableUtil.LoadLineStyles(oPattern, mtPlotSettings.oDisplaySettings, sName & sPtrnName)

        oPattern.PlotSpecificPattern(moDP, mtPlotSettings.oIndicatorLib, oSystemPlot, tResult, nStartRec, nEndRec)

        AddPatternPlot = oSystemPlot
    End Function

    Private Sub SetupAssistants()
        Dim fTBOWidth As Single
        'decide which bitmap to display depending on the zoom level of the chart.

        'PERF: this is called on every draw; it was done to fix a bug,
        'but causes a performance cost whenever a graph with a bullet draws.

        If moPicture Is Nothing Then Exit Sub

        'tbo width
        fTBOWidth = moPicture.XUserToDev(moPicture.RightTBO, 1) - moPicture.XUserToDev(moPicture.RightTBO - 1, 1)

        'large
        If fTBOWidth > 25 Then
            msBitmapPath = ASSISTANT_BITMAPPATH_LARGE
            mnTextureID = mnTextureIDLarge
            mnBitmapSize = ASSISTANT_BITMAP_SIZE
            ' ASSISTANT_BITMAP_SIZE / 2 is a Double division giving 16, which is converted back to
            ' Short; size, bullet size and offset are the same in all three branches.
            mnBulletSize = ASSISTANT_BITMAP_SIZE / 2
            mnYOffset = 5

            'medium
        ElseIf fTBOWidth > 10 Then
            ' Example widths: 30 device units picks large, 12 picks medium, and exactly 10 falls
            ' through to small, because both tests are strict.
            msBitmapPath = ASSISTANT_BITMAPPATH_MEDIUM
            mnTextureID = mnTextureIDMedium
            mnBitmapSize = ASSISTANT_BITMAP_SIZE
            mnBulletSize = ASSISTANT_BITMAP_SIZE / 2
            mnYOffset = 5

            'small
        Else
            msBitmapPath = ASSISTANT_BITMAPPATH_SMALL
            mnTextureID = mnTextureIDSmall
            mnBitmapSize = ASSISTANT_BITMAP_SIZE
            mnBulletSize = ASSISTANT_BITMAP_SIZE / 2
            mnYOffset = 5
        End If
    End Sub

    ''' <summary>
    ''' Asks the owning graph manager for a patterns-type plot, terminates it, then initializes it
    ''' again with this object as manager, the series' periodicity and compression, and the
    ''' price-plot chart zone. The name is assigned last. It needs moGraphManager, so it can run
    ''' only after Initialize has stored it.
    ''' </summary>
    Private Function SetupSystemPlot(ByVal sPatternName As String, ByVal sPatternKey As String, ByVal dStartDate As Date, ByVal sProgID As String, ByVal oDP As COTDPBase) As CSystemPlotBase
        Dim sGraphName As String
        Dim oSystemPlot As CSystemPlotExBase

        sGraphName = MakeGraphName(sPatternName, sPatternKey, dStartDate)

        oSystemPlot = moGraphManager.CreateSystemPlot(oDP, CType(oDP, CNSDPBase).Periodicity, CType(oDP, CNSDPBase).Compression, "", sGraphName, enuPlotType.enuPlotTypePatterns, sProgID, Me)
        oSystemPlot.Terminate(False)

        oSystemPlot.ProgID = sProgID
        oSystemPlot.Initialize(Me, oDP, CType(oDP, CNSDPBase).Periodicity, CType(oDP, CNSDPBase).Compression, "", enuPlotType.enuPlotTypePatterns, enuPCDChartZone.enuChartZonePricePlot)

        oSystemPlot.Name = sGraphName

        SetupSystemPlot = oSystemPlot
    End Function

    'x/y points are in user units
    Private Sub AddAssistant(ByVal tResult As CPatternBase.TypePatternResult, _
                             ByVal nTerm As enuPatternTerm, _
                             ByVal nDirection As enuPatternDirection, _
                             ByVal nStartRec As Integer, _
                             ByVal nFormRec As Integer, _
                             ByVal nEndRec As Integer, _
                             ByVal nEndTBO As Integer, _
                             ByVal fPrice As Single, _
                             ByVal oPlot As CSystemPlotBase)
        ' Appends one entry to the array filed under nEndRec, which must lie inside
        ' matAssistantInfo. Example: with two entries already there, the array grows to three and
        ' the new entry lands at index 2; with none, it becomes a one-element array. Both branches
        ' of the final If write the last slot, since a one-element array's last index is 0.
        Dim atAssistants() As TypeAssistantInfo
        Dim tAssist As TypeAssistantInfo

        atAssistants = matAssistantInfo(nEndRec)
        If atAssistants Is Nothing Then
            ReDim atAssistants(0)
            ' tAssist is a copy of the new slot's default value, so it has to be written back into
            ' the array after it is filled.
            tAssist = atAssistants(0)
        Else
            ReDim Preserve atAssistants(atAssistants.Length)
            tAssist = atAssistants(atAssistants.Length - 1)
        End If
        tAssist.sPatternName = tResult.sPatternName
        tAssist.sPatternKey = tResult.sPatternKey
        tAssist.sPatternDesc = tResult.sDescription
        tAssist.nPatternType = tResult.nType
        tAssist.nStrength = tResult.nStrength
        tAssist.nDirection = nDirection
        tAssist.nTerm = nTerm
        tAssist.dStartDate = tResult.dStartDate
        tAssist.dEndDate = tResult.dEndDate
        tAssist.nStartRec = nStartRec
        tAssist.nFormRec = nFormRec
        tAssist.nEndRec = nEndRec
        tAssist.nEndTBO = nEndTBO
        tAssist.fPrice = fPrice
        tAssist.oPlot = oPlot

        If atAssistants.Length - 1 > 0 Then
            atAssistants(atAssistants.Length - 1) = tAssist
        Else
            atAssistants(0) = tAssist
        End If

        matAssistantInfo(nEndRec) = atAssistants
    End Sub

    ''' <summary>
    ''' Example: symbol XYZ, name N and key K give "CPatternPlotManager: XYZ (N-K-&lt;date&gt;)",
    ''' where CStr formats the date in the current culture. "NONE" is used for the symbol when there
    ''' is no series.
    ''' </summary>
    Private Function MakeGraphName(ByVal sPatternName As String, ByVal sPatternKey As String, ByVal dStartDate As Date) As String
        Dim sSymbol As String

        If moDP IsNot Nothing Then
            sSymbol = CType(moDP, CNSDPBase).Symbol
        Else
            sSymbol = "NONE"
        End If

        MakeGraphName = "CPatternPlotManager: " & sSymbol & " (" & sPatternName & "-" & sPatternKey & "-" & CStr(dStartDate) & ")"
    End Function

    ''' <summary>
    ''' Returns True when the hover state changed in a way the next draw must show: a new assistant
    ''' was activated, or a previously active one was dropped. It first clears the flag on the entry
    ''' recorded in the active pattern. Then, if bullets are shown at all, it maps the mouse to a
    ''' record and looks for the nearest bullet within ten records of it.
    ''' </summary>
    Private Function CheckForSelection(ByVal fMouseX As Single, ByVal fMouseY As Single, ByVal bMouseMove As Boolean) As Boolean
        Dim nMouseY As Single
        Dim nMouseX As Single
        Dim nRec As Integer
        Dim nClosestPattern As Integer
        Dim nClosestRec As Integer

        'pattern plot bullets and assistant info take two forms.
        'ACTIVE ASSISTANT:
        'these should occur when mouse is over a bullet.
        'they change depending on the current bullet pattern in view.
        'the mouse only needs to be over the assistant to show it, not the bullet.
        'when mouse moves over a different bullet, the active assistant updates accordingly
        'this info should contain all the assistant properties (description etc to display).
        '
        'used for allowing users to click on an assistant to read more about it.
        'this assistant is visible for all assistant bullets that are displayed on the
        'chart, but it is only active when a bullet is selected, and it is capable of ONLY 
        'showing the assistant for the current bullet (not each assistant at a bullet location
        'as is the case with static assistant info. (i.e. with more than one pattern
        'terminated at a specific bullet location).
        '
        'STATIC ASSISTANT:
        'this represents the bullets that are displayed on the screen, in the
        'current pattern display settings for the records in view. the assistant here
        'is only viewable when mouse is moused over it. it can be a set of assistants
        'as the pattern settings evolve.  multiple assistants may be displayed at a
        'given bullet location but only the active assistant is displayable, so the
        'static properties for multiple assistants at a given bullet is just not needed.
        '
        'so basically we show static bullets for all bullet locations in the visible range
        'depending on the current pattern settings (display + enabled).  when mouse
        'moves over a bullet, we show the active assistant, based on the current 
        'static settings for the pattern display and enabled patterns.
        'if there are no displayed bullets, then there is no active assistant. if there
        'are bullets, but the mouse is not over them, there is no active assistant.
        'the active assistant is visible only when the mouse is over the correct bullet or an assistant.
        'the bullet location is saved in the active assistant.

        'clear active assistant info...
        If moDP Is Nothing Then Exit Function
        If matAssistantInfo Is Nothing Then Exit Function

        If moActivePattern.Selected = True Then
            ' Clearing first keeps at most one entry flagged; if the same entry is found again
            ' below, it is simply flagged again.
            matAssistantInfo(moActivePattern.EndRec)(moActivePattern.Pattern).bSelected = False
        End If

        'check if mouse over assistant of active bullet
        If mtPlotSettings.nAssistantVisibility <> enuPatternVisibility.enuPatternVisibilityNone Then

            'first check if mouse is over one of the bullet locations for the current
            'pattern settings (i.e. all bullets currently displayed).
            nMouseY = moPicture.YDevToUser(fMouseY, mnScale)
            ' The X position in user units is a TBO; Fix truncates it toward zero, so 57.8 becomes
            ' 57.
            nMouseX = moPicture.XDevToUser(fMouseX, mnScale)

            ' A negative record means nothing lies under the pointer, and the function returns
            ' False.
            nRec = moDP.FindRecordByTBO(Fix(nMouseX))
            If nRec < 0 Then Exit Function

            'set active assistant info for display if an assistant is found
            If FindCloseOccurrance(fMouseX, fMouseY, nRec, nClosestPattern, nClosestRec) = True Then
                ' The nearest bullet must still pass the rectangle test of CloseToAssistant; being
                ' nearest is not enough on its own.
                If CloseToAssistant(fMouseX, fMouseY, matAssistantInfo(nClosestPattern)(nClosestRec).nEndTBO, matAssistantInfo(nClosestPattern)(nClosestRec).fPrice, matAssistantInfo(nClosestPattern)(nClosestRec).nDirection) = True Then
                    matAssistantInfo(nClosestPattern)(nClosestRec).bSelected = True
                    ' Stores the entry with its record and inner index, so the next check can
                    ' clear its flag and the draw can find it again.
                    Call moActivePattern.SetInformation(matAssistantInfo(nClosestPattern)(nClosestRec), nClosestPattern, nClosestRec, True)
                    Return True
                End If
            End If
        End If

        'if at this point clear the active assistant state.
        'this is only the case when no bullets are displayed and
        'mouse is over an assistant (i.e. overlapping assistants on gui points).
        If moActivePattern.Selected = True Then
            'clear active assistant
            moActivePattern = New CActivePattern

            'redraw true if assistant state changed from active to inactive.
            Return True
        End If
    End Function

    ''' <summary>
    ''' Searches the records from ten before to ten after nCurrentRec, clipped to 0 and to the last
    ''' record, for the formed bullet whose centre is nearest the mouse in device units. Example:
    ''' nCurrentRec 5 in a 100-record series searches records 0 to 15. It returns False when no
    ''' bullet qualifies or the range runs past matAssistantInfo.
    ''' </summary>
    Private Function FindCloseOccurrance(ByVal fMouseX As Single, ByVal fMouseY As Single, ByVal nCurrentRec As Integer, ByRef nClosestRec As Integer, ByRef nClosestPattern As Integer) As Boolean
        Dim fYPos As Single
        Dim fXPos As Single
        Dim bFoundClosest As Boolean
        Dim bSkipAssistant As Boolean
        Dim dDistance As Double
        Dim nLocalClosestRec As Integer
        Dim nLocalClosestOccurrance As Integer
        Dim tLocalAssistInfo() As TypeAssistantInfo
        Dim nFirstRec As Integer
        Dim nLastRec As Integer

        'check closest record in a master 21x3 grid.
        'check closest occurance of that record.

        If moDP Is Nothing OrElse CType(moDP, CNSDPBase).NumRec <= 0 Then Exit Function
        ' The visible records are needed only by the MostRecent and RightEdge filters below.
        If GetBounds(nFirstRec, nLastRec) = False Then Exit Function

        'get past 10 bars.
        If nCurrentRec - 10 >= 0 Then nLocalClosestRec = nCurrentRec - 10

        'get forward ten bars.
        If CType(moDP, CNSDPBase).NumRec - 1 > nCurrentRec + 10 Then
            nLocalClosestOccurrance = nCurrentRec + 10
        Else
            nLocalClosestOccurrance = CType(moDP, CNSDPBase).NumRec - 1
        End If

        If nLastRec > matAssistantInfo.Length - 1 Then Return False
        If nLocalClosestOccurrance > matAssistantInfo.Length - 1 Then Return False
        For nLoopRec2 As Integer = nLocalClosestRec To nLocalClosestOccurrance
            If Not matAssistantInfo(nLoopRec2) Is Nothing Then
                tLocalAssistInfo = matAssistantInfo(nLoopRec2)
                For nLoopPattern As Integer = 0 To tLocalAssistInfo.Length - 1
                    If tLocalAssistInfo(nLoopPattern).nPatternType = CPatternBase.enuPatternType.enuPatternFormed Then
                        'dont turn off the bullets in designer because only the scratchpad
                        'pattern list will show in the designer.
                        If mtPlotSettings.sPatternKey Is Nothing OrElse mtPlotSettings.sPatternKey.Length = 0 Then
                            'check most recent bullets only for pattern.
                            If mtPlotSettings.nAssistantVisibility = enuPatternVisibility.enuPatternVisibilityMostRecent Then
                                bSkipAssistant = MostRecentAssistant(tLocalAssistInfo(nLoopPattern), nFirstRec, nLastRec) = False
                            ElseIf mtPlotSettings.nAssistantVisibility = enuPatternVisibility.enuPatternVisibilityRightEdge Then
                                'check right edge bullets only for pattern.
                                bSkipAssistant = moDP.FindRecordByTBO(tLocalAssistInfo(nLoopPattern).nEndTBO) < nLastRec - mtPlotSettings.nRightEdge + 1
                            End If
                        End If

                        'if bullets are displayed for previous bar then....
                        If bSkipAssistant = False Then
                            'check just the x location of the primary assistant.
                            fXPos = moPicture.XUserToDev(tLocalAssistInfo(nLoopPattern).nEndTBO, mnScale)
                            'assume that direction is constant for assistants at each bullet location.
                            If tLocalAssistInfo(nLoopPattern).nDirection = -1 Then
                                ' The bullet's centre is its top edge, placed as in DrawAssistant,
                                ' plus half the bullet size. Example: a price at device Y 200 with
                                ' offset 5 and bullet 16 gives 213 for direction -1 and 187
                                ' otherwise.
                                fYPos = moPicture.YUserToDev(tLocalAssistInfo(nLoopPattern).fPrice, mnScale) + (mnYOffset + mnBulletSize / 2)
                            Else
                                fYPos = moPicture.YUserToDev(tLocalAssistInfo(nLoopPattern).fPrice, mnScale) - (mnYOffset + mnBulletSize / 2)
                            End If

                            'check if tbo is greater than zero because we have a bullet there...
                            If tLocalAssistInfo(nLoopPattern).nEndTBO > 0 Then

                                ' The first candidate sets the baseline distance; later ones
                                ' replace it only when strictly closer, so a tie keeps the earlier
                                ' record and index.
                                If bFoundClosest = False Then

                                    dDistance = DistPoints(New PointF(fMouseX, fMouseY), New PointF(fXPos, fYPos))

                                    nClosestRec = nLoopRec2
                                    nClosestPattern = nLoopPattern

                                    bFoundClosest = True
                                Else
                                    If DistPoints(New PointF(fMouseX, fMouseY), New PointF(fXPos, fYPos)) < dDistance Then

                                        dDistance = DistPoints(New PointF(fMouseX, fMouseY), New PointF(fXPos, fYPos))

                                        nClosestRec = nLoopRec2
                                        nClosestPattern = nLoopPattern

                                    End If
                                End If

                            End If
                        End If

                    End If
                Next nLoopPattern
            End If
        Next nLoopRec2

        Return bFoundClosest
    End Function

    ''' <summary>
    ''' Maps the picture's left and right TBOs to records. A negative left is clamped to 0, while a
    ''' negative right, a missing series, or a left past the right all give False.
    ''' </summary>
    Private Function GetBounds(ByRef nStartRec As Integer, ByRef nEndRec As Integer) As Boolean
        If moDP Is Nothing Then Exit Function

        nStartRec = moDP.FindRecordByTBO(moPicture.LeftTBO)
        nEndRec = moDP.FindRecordByTBO(moPicture.RightTBO)

        If nStartRec < 0 Then
            nStartRec = 0
        End If

        If nEndRec < 0 Then
            Return False
        End If

        If nStartRec > nEndRec Then Exit Function

        Return True

    End Function

    ''' <summary>
    ''' Scans from nEndRec back to nStartRec and stops at the first formed entry with the same
    ''' pattern name, compared without case. The candidate counts as most recent only if that entry
    ''' ends at the same TBO. Example: with one name ending at TBOs 90 and 80 in view, checking the
    ''' one at 80 returns False. No match returns False.
    ''' </summary>
    Private Function MostRecentAssistant(ByVal tAssistToCheck As TypeAssistantInfo, ByVal nStartRec As Integer, ByVal nEndRec As Integer) As Boolean
        Dim nLoop1 As Integer
        Dim nLoop2 As Integer
        Dim tAssistInfo As TypeAssistantInfo
        Dim tAssist() As TypeAssistantInfo

        For nLoop1 = nEndRec To nStartRec Step -1
            If Not matAssistantInfo(nLoop1) Is Nothing Then
                tAssist = matAssistantInfo(nLoop1)
                For nLoop2 = 0 To tAssist.Length - 1
                    tAssistInfo = tAssist(nLoop2)

                    'dont compare alerts that are senior. where no pattern result.
                    If tAssistInfo.nPatternType = CPatternBase.enuPatternType.enuPatternFormed Then
                        If StrComp(tAssistInfo.sPatternName, tAssistToCheck.sPatternName, CompareMethod.Text) = 0 Then
                            Return (tAssistInfo.nEndTBO = tAssistToCheck.nEndTBO)
                        End If
                    End If
                Next nLoop2
            End If
        Next nLoop1
    End Function

    ''' <summary>
    ''' Overload used by DrawSelectedAssistant. It is True when atRecent, the entries drawn in the
    ''' MostRecent bullet pass, holds a formed entry with the same key, compared without case, and
    ''' the same start and end dates.
    ''' </summary>
    Private Function MostRecentAssistant(ByVal sPatternKey As String, ByVal dStartDate As Date, ByVal dEndDate As Date, ByVal atRecent() As TypeAssistantInfo) As Boolean
        Dim tAssistInfo As TypeAssistantInfo
        Dim nLocalLoop As Integer

        If atRecent Is Nothing Then Exit Function
        For nLocalLoop = 0 To atRecent.Length - 1
            tAssistInfo = atRecent(nLocalLoop)

            'dont compare alerts that are senior. where no pattern result.
            If tAssistInfo.nPatternType = CPatternBase.enuPatternType.enuPatternFormed Then
                If StrComp(tAssistInfo.sPatternKey, sPatternKey, CompareMethod.Text) = 0 And _
                    tAssistInfo.dStartDate = dStartDate And _
                    tAssistInfo.dEndDate = dEndDate Then
                    Return True
                End If
            End If
        Next nLocalLoop
    End Function

    Private Function DistPoints(ByRef oP1 As PointF, ByRef oP2 As PointF) As Double

        ' Euclidean distance; for example, (0,0) to (3,4) gives 5.
        DistPoints = Math.Sqrt(Math.Abs(((oP2.X - oP1.X) ^ 2) + ((oP2.Y - oP1.Y) ^ 2)))

    End Function

    ''' <summary>
    ''' Builds the bullet's rectangle around TBO fX1 and price fY1 in user units, placed as
    ''' DrawAssistant places it. It converts the corners back to device units and accepts the mouse
    ''' up to 10 device units outside them. Example: corners at X 100 and 116 accept a mouse X
    ''' strictly between 90 and 126. Prices beyond plus or minus 1e20 return False at once.
    ''' </summary>
    Private Function CloseToAssistant(ByVal fMouseX As Single, ByVal fMouseY As Single, ByVal fX1 As Single, ByVal fY1 As Single, ByVal nDirection As enuPatternDirection) As Boolean
        Dim fX2 As Single
        Dim fY2 As Single
        Dim nX1Dev As Single
        Dim nY1Dev As Single
        Dim nX2Dev As Single
        Dim nY2Dev As Single

        'fY1 is price level of assistant, derived. below.
        If fY1 < -CDbl(1.0E+20) Or fY1 > CDbl(1.0E+20) Then Exit Function

        'x1 is left side of assistant with respect to point basepoint (x in user units)
        fX1 = fX1 + (moPicture.XDevToUser(0, mnScale) - moPicture.XDevToUser(mnBulletSize / 2, mnScale))

        'x2 is rightmost distance of the assistant with respect to the basepoint.
        fX2 = fX1 + (moPicture.XDevToUser(mnBulletSize, mnScale) - moPicture.XDevToUser(0, mnScale))

        ' Direction -1 shifts the box by mnYOffset device units, converted to user units. The
        ' other direction shifts it by bullet size plus offset with the opposite sign, which
        ' matches where DrawAssistant draws.
        If nDirection = -1 Then
            fY1 = fY1 + (moPicture.YDevToUser(mnYOffset, mnScale) - moPicture.YDevToUser(0, mnScale))
        Else
            fY1 = fY1 + (moPicture.YDevToUser(0, mnScale) - moPicture.YDevToUser(mnBulletSize + mnYOffset, mnScale))
        End If
        ' fY2 lies one bullet height further in user units; both corners are then converted back
        ' to device units for the test.
        fY2 = fY1 + (moPicture.YDevToUser(mnBulletSize, mnScale) - moPicture.YDevToUser(0, mnScale))

        nX1Dev = moPicture.XUserToDev(fX1, mnScale)
        nX2Dev = moPicture.XUserToDev(fX2, mnScale)
        nY1Dev = moPicture.YUserToDev(fY1, mnScale)
        nY2Dev = moPicture.YUserToDev(fY2, mnScale)

        If fMouseX > nX1Dev - 10 And fMouseX < nX2Dev + 10 Then
            If fMouseY > nY1Dev - 10 And fMouseY < nY2Dev + 10 Then
                CloseToAssistant = True
            End If
        End If
    End Function

    'x/y points are in user units
    Private Sub DrawAssistants(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nBulletRec As Integer, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        ' Draws the bullets for records nBulletRec to nEndRec, then the selected assistant's
        ' patterns and text. oLastPatternRec collects the entries drawn in the MostRecent pass so
        ' DrawSelectedAssistant can restrict itself to them; in the other modes it stays Nothing.
        Dim oLastPatternRec() As TypeAssistantInfo = Nothing
        Dim bGenMatch As Boolean
        Dim bGenDisplayed As Boolean
        Dim nLoopIndex As Integer
        Dim nPrevDirection As enuPatternDirection

        ' Must run before any bullet is drawn, because it chooses the texture and sizes for the
        ' current zoom.
        SetupAssistants()

        If mtPlotSettings.nAssistantVisibility <> enuPatternVisibility.enuPatternVisibilityMostRecent Then
            For nLoopRec As Integer = nBulletRec To nEndRec
                If Not matAssistantInfo(nLoopRec) Is Nothing Then
                    For nLoopPattern As Integer = 0 To matAssistantInfo(nLoopRec).Length - 1
                        With matAssistantInfo(nLoopRec)(nLoopPattern)
                            If .nPatternType = CPatternBase.enuPatternType.enuPatternFormed Then

                                'decide if we can display the assistant or not
                                'based on the direction of the one where mouse is hovering.
                                If .bSelected = True Then
                                    bGenDisplayed = True
                                    nPrevDirection = .nDirection
                                End If

                                If bGenDisplayed = True Then
                                    bGenMatch = (.nDirection = nPrevDirection)
                                End If

                                Call DrawAssistant(.nEndTBO, .fPrice, .nDirection, bGenMatch)

                            End If
                        End With
                    Next nLoopPattern
                    ' Reset per record so that highlighting never carries into the next record.
                    bGenDisplayed = False
                    bGenMatch = False
                End If
            Next nLoopRec
        Else
            'draw bullets in reverse order so we can easily draw the most recent
            'assistants for a given pattern.

            For nLoopRec As Integer = nEndRec To nBulletRec Step -1
                If Not matAssistantInfo(nLoopRec) Is Nothing Then
                    For nLoopPattern As Integer = 0 To matAssistantInfo(nLoopRec).Length - 1
                        With matAssistantInfo(nLoopRec)(nLoopPattern)
                            'if only most recent patterns selected...
                            If Not MostRecentFormed(matAssistantInfo(nLoopRec)(nLoopPattern), oLastPatternRec) Then
                                ' MostRecentFormed returns False for non-formed entries, so they
                                ' reach this test and are skipped here.
                                If .nPatternType = CPatternBase.enuPatternType.enuPatternFormed Then

                                    'decide if we can display the assistant or not
                                    'based on the direction of the one where mouse is hovering.
                                    If .bSelected = True Then
                                        bGenDisplayed = True
                                        nPrevDirection = .nDirection
                                    End If

                                    If bGenDisplayed = True Then
                                        bGenMatch = (.nDirection = nPrevDirection)
                                    End If

                                    Call DrawAssistant(.nEndTBO, .fPrice, .nDirection, bGenMatch)

                                    ' Grows by one element for each bullet drawn; nLoopIndex is
                                    ' the next free slot.
                                    ReDim Preserve oLastPatternRec(nLoopIndex)
                                    oLastPatternRec(nLoopIndex) = matAssistantInfo(nLoopRec)(nLoopPattern)
                                    nLoopIndex += 1
                                End If

                            End If
                        End With
                    Next nLoopPattern
                    bGenDisplayed = False
                    bGenMatch = False
                End If
            Next nLoopRec
        End If

        ' Runs in every mode; oLastPatternRec is used only by its MostRecent branch.
        Call DrawSelectedAssistant(fOri_X, fOri_Y, fWidth, fHeight, nBulletRec, nStartRec, nEndRec, oLastPatternRec)

    End Sub

    ''' <summary>
    ''' Draws nothing unless an assistant is active and its end record lies between nBulletRec and
    ''' nEndRec. Otherwise it draws the patterns of the formed entries at that record that share the
    ''' active direction, and joins their descriptions, one per line, into the text beside the
    ''' bullet.
    ''' </summary>
    Private Sub DrawSelectedAssistant(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nBulletRec As Integer, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal atAssistRecent() As TypeAssistantInfo)
        Dim tAssist As TypeAssistantInfo
        Dim sPatternDesc As String

        sPatternDesc = Nothing
        If moActivePattern.Selected = True And _
           moActivePattern.EndRec >= nBulletRec And _
           moActivePattern.EndRec <= nEndRec Then

            If mtPlotSettings.nAssistantVisibility <> enuPatternVisibility.enuPatternVisibilityMostRecent Then

                ' EndRec was stored by CheckForSelection, so this iterates the array filed under
                ' the active bullet's record.
                For Each tAssist In matAssistantInfo(moActivePattern.EndRec)
                    If tAssist.nPatternType = CPatternBase.enuPatternType.enuPatternFormed And _
                    tAssist.nDirection = moActivePattern.Direction Then
                        ' With pattern visibility All these plots were already drawn by
                        ' DrawFormedPatterns, so they are not drawn a second time.
                        If mtPlotSettings.nPatternVisibility <> enuPatternVisibility.enuPatternVisibilityAll Then
                            Call DrawPattern(tAssist.oPlot, fOri_X, fOri_Y, fWidth, fHeight, nStartRec, nEndRec)
                        End If
                        ' Concatenating onto a Nothing string behaves like concatenating onto an
                        ' empty one in Visual Basic.
                        sPatternDesc += tAssist.sPatternDesc & vbCrLf
                    End If
                Next tAssist
                ' Removes the final line break so the text block ends with the last description.
                sPatternDesc = sPatternDesc.TrimEnd(New Char() {ControlChars.Cr, ControlChars.Lf})
                Call DrawAssistantText(sPatternDesc)
            Else

                ' In MostRecent mode only entries drawn as bullets in this pass qualify, and their
                ' patterns are drawn whatever the pattern visibility.
                For Each tAssist In matAssistantInfo(moActivePattern.EndRec)
                    If tAssist.nPatternType = CPatternBase.enuPatternType.enuPatternFormed And _
                    tAssist.nDirection = moActivePattern.Direction AndAlso _
                                 MostRecentAssistant(tAssist.sPatternKey, tAssist.dStartDate, tAssist.dEndDate, atAssistRecent) Then
                        Call DrawPattern(tAssist.oPlot, fOri_X, fOri_Y, fWidth, fHeight, nStartRec, nEndRec)
                        sPatternDesc += tAssist.sPatternDesc & vbCrLf
                    End If
                Next tAssist
                Call DrawAssistantText(sPatternDesc)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws one bullet from a sprite sheet split into quarters. Unselected direction -1 samples U
    ''' and V from 0 to 0.5, other unselected directions sample U from 0.5 to 1, and selected
    ''' bullets sample U from 0 to 0.5 with V from 0.5 to 1 in both directions. fOffset is half a
    ''' texel of the 32-pixel sheet, 0.5/32 = 0.015625.
    ''' </summary>
    Private Sub DrawAssistant(ByVal fX As Single, ByVal fY As Single, ByVal nDirection As enuPatternDirection, ByVal bSelected As Boolean)
        Dim fULX As Single
        Dim fULY As Single
        Dim fOffset As Single
        Dim fULU As Single
        Dim fULV As Single
        Dim fLRU As Single
        Dim fLRV As Single

        'decide offset for texture.
        fOffset = 0.5F / mnBitmapSize

        If bSelected = False Then

            'setup texture coords. first is always unselected state.
            If nDirection = -1 Then
                fULU = fOffset
                fLRU = 0.5 - fOffset
            Else
                fULU = 0.5 + fOffset
                fLRU = 1
            End If

            fULV = fOffset
            fLRV = 0.5 - fOffset

        Else
            fULU = fOffset
            fLRU = 0.5 - fOffset

            fULV = 0.5 + fOffset
            fLRV = 1
        End If

        'calc the screen pos for plotting
        fULX = moPicture.XUserToDev(fX, mnScale)
        fULY = moPicture.YUserToDev(fY, mnScale)

        'display texture on screen
        moPicture.DrawScale = 0
        ' The vertical shift matches FindCloseOccurrance and CloseToAssistant: +mnYOffset for
        ' direction -1, otherwise minus the bullet size plus offset, so the two directions sit on
        ' opposite sides of the price.
        If nDirection = -1 Then
            fULY = fULY + mnYOffset
        Else
            fULY = fULY - (mnBulletSize + mnYOffset)
        End If
        ' The last four arguments are the device position and the 16-by-16 size; X moves left by
        ' half a bullet so the bar sits in its middle.
        moPicture.Texture(mnTextureID, -1, fULU, fULV, fLRU, fLRV, 0, 0, fULX - mnBulletSize / 2, fULY, mnBulletSize, mnBulletSize)

    End Sub

    ''' <summary>
    ''' Places the active assistant's text level with its bullet's top edge, on a side chosen by
    ''' free TBOs. When fewer TBOs lie to the right than to the left, the text goes left unless at
    ''' least 200 remain on the right; otherwise it goes right unless at least 200 remain on the
    ''' left. Example, view 0 to 500: a bullet at 450 puts the text left, at 100 right, and at 250
    ''' left.
    ''' </summary>
    Private Sub DrawAssistantText(ByVal sPatternDescs As String)

        Dim nScreenY As Single
        Dim nScreenX As Single
        Dim fRightX As Single
        Dim fLeftX As Single
        Dim eAlign As enuTextFormat
        Dim fTBOsToRight As Single
        Dim fTBOsToLeft As Single

        If moPicture Is Nothing Then Exit Sub

        ' DrawScale is reset to 0 before drawing at the device coordinates computed below, as in
        ' DrawAssistant.
        moPicture.DrawScale = 0

        'determine best alignment for text...
        If moActivePattern.Direction = -1 Then
            nScreenY = moPicture.YUserToDev(moActivePattern.PriceLevel, mnScale) + mnYOffset
        Else
            nScreenY = moPicture.YUserToDev(moActivePattern.PriceLevel, mnScale) - (mnBulletSize + mnYOffset)
        End If

        'find the largest rightward or leftward area for text display.
        'to draw to the left or to the right of the bullet.
        fTBOsToRight = moPicture.RightTBO - moActivePattern.EndTBO
        fTBOsToLeft = moActivePattern.EndTBO - moPicture.LeftTBO

        'position for text to the right of the bullet.
        fRightX = moPicture.XUserToDev(moActivePattern.EndTBO, mnScale) + (mnBulletSize / 2) + 2
        'position for text to the left of the bullet.
        fLeftX = moPicture.XUserToDev(moActivePattern.EndTBO, mnScale) - (mnBulletSize / 2)

        'find best side
        If fTBOsToRight < fTBOsToLeft Then
            'stick with left side.
            If fTBOsToRight < 200 Then
                ' Right alignment is paired with the position left of the bullet, and left
                ' alignment with the position right of it.
                eAlign = enuTextFormat.enuTextFormatRight
                nScreenX = fLeftX
            Else
                eAlign = enuTextFormat.enuTextFormatLeft
                nScreenX = fRightX
            End If
        Else
            'go right!
            If fTBOsToLeft < 200 Then
                eAlign = enuTextFormat.enuTextFormatLeft
                nScreenX = fRightX
            Else
                eAlign = enuTextFormat.enuTextFormatRight
                nScreenX = fLeftX
            End If
        End If

        ' The colour comes from the plot settings; the zeros and Nothing are the same for every
        ' assistant.
        Call moPicture.Text(sPatternDescs, nScreenX, nScreenY, 0, 0, mtPlotSettings.nAssistantTextColor, Nothing, eAlign)
    End Sub

    'x/y points are in user units
    Private Sub DrawFormedPatterns(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nPatternRec As Integer, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim oLastPatternRec() As TypeAssistantInfo = Nothing
        Dim nLoopIndex As Integer

        ' Draws the plots of formed entries ending between nPatternRec and nEndRec. In MostRecent
        ' mode it walks backwards and draws only the latest occurrence of each pattern name and
        ' term; in the other modes it draws every entry in range.
        If mtPlotSettings.nPatternVisibility <> enuPatternVisibility.enuPatternVisibilityMostRecent Then

            For nLoopRec As Integer = nPatternRec To nEndRec
                If Not matAssistantInfo(nLoopRec) Is Nothing Then
                    For nLoopPattern As Integer = 0 To matAssistantInfo(nLoopRec).Length - 1
                        With matAssistantInfo(nLoopRec)(nLoopPattern)
                            If .nPatternType = CPatternBase.enuPatternType.enuPatternFormed Then
                                ' Each plot is given the visible record range, whatever its own
                                ' start and end.
                                Call DrawPattern(.oPlot, fOri_X, fOri_Y, fWidth, fHeight, nStartRec, nEndRec)
                            End If
                        End With
                    Next nLoopPattern
                End If
            Next nLoopRec
        Else
            'shows most recent patterns only.
            'shows most recent generation only for each pattern.
            'i.e. start's at end rec and works backward
            'shows first, then tracks the pattern information.  if seen again, we wont show it.
            'if assistant bullets are displayed in the range, then the bullets will show for
            'any pattern that is not most recent.
            For nLoopRec As Integer = nEndRec To nPatternRec Step -1
                If Not matAssistantInfo(nLoopRec) Is Nothing Then
                    For nLoopPattern As Integer = 0 To matAssistantInfo(nLoopRec).Length - 1
                        With matAssistantInfo(nLoopRec)(nLoopPattern)
                            If .nPatternType = CPatternBase.enuPatternType.enuPatternFormed Then
                                ' Example: name H with short term ending at records 140 and 120,
                                ' plus H with medium term at 110. Record 140 is drawn, 120 is
                                ' skipped, and 110 is drawn because its term differs.
                                If MostRecentFormed(matAssistantInfo(nLoopRec)(nLoopPattern), oLastPatternRec) = False Then
                                    Call DrawPattern(.oPlot, fOri_X, fOri_Y, fWidth, fHeight, nStartRec, nEndRec)

                                    'add current pattern to the most recent patterns array, loop index and continue processing.
                                    ReDim Preserve oLastPatternRec(nLoopIndex)
                                    oLastPatternRec(nLoopIndex) = matAssistantInfo(nLoopRec)(nLoopPattern)
                                    nLoopIndex += 1
                                End If
                            End If
                        End With
                    Next nLoopPattern
                End If
            Next nLoopRec
        End If
    End Sub

    'x/y points are in user units
    Private Sub DrawFormingPatterns(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)

        ' Scans every record, not only the visible ones, because entries are filed by end record
        ' and a pattern formed in view may end after it; the form record must lie between
        ' nStartRec and nEndRec.
        If mtPlotSettings.bDisplayForming = False Then Exit Sub

        For nLoopRec As Integer = 0 To matAssistantInfo.Length - 1
            If Not matAssistantInfo(nLoopRec) Is Nothing Then
                For nLoopPattern As Integer = 0 To matAssistantInfo(nLoopRec).Length - 1
                    With matAssistantInfo(nLoopRec)(nLoopPattern)
                        If .nFormRec >= nStartRec And .nFormRec <= nEndRec Then
                            Select Case .nPatternType
                                Case CPatternBase.enuPatternType.enuPatternFormed
                                    'plot a forming pattern.
                                    If .nFormRec >= nStartRec And .nFormRec <= nEndRec And .nEndRec > nEndRec Then
                                        Call DrawPattern(.oPlot, fOri_X, fOri_Y, fWidth, fHeight, nStartRec, nEndRec)
                                    End If
                                Case CPatternBase.enuPatternType.enuPatternForming
                                    'plot a break that just occurred.
                                    If .nFormRec >= nStartRec And .nFormRec <= nEndRec And .nEndRec >= nEndRec Then
                                        Call DrawPattern(.oPlot, fOri_X, fOri_Y, fWidth, fHeight, nStartRec, nEndRec)
                                    End If
                                Case CPatternBase.enuPatternType.enuPatternExpired
                                    'if we have a contact and the contact point was in the past for
                                    'a pattern, then plot a contact for that pattern.
                                    If .nEndRec >= nEndRec And .nFormRec <= nEndRec Then
                                        Call DrawPattern(.oPlot, fOri_X, fOri_Y, fWidth, fHeight, nStartRec, nEndRec)
                                    End If
                            End Select
                        End If
                    End With
                Next nLoopPattern
            End If
        Next nLoopRec
    End Sub

    'plots the pivots plot to the chart.
    Private Sub DrawPivotPoints(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)

        ' moPivotPlot exists only when InitializePivotsPlot found a pivot term and data.
        If Not moPivotPlot Is Nothing Then
            DrawPattern(moPivotPlot, fOri_X, fOri_Y, fWidth, fHeight, nStartRec, nEndRec)
        End If

    End Sub

    Private Sub DrawPattern(ByVal oPlot As IOTSystemPlotEx, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        ' System plots number their graphs from 1; each graph is drawn over the same area and
        ' record range, and a plot with zero graphs draws nothing.
        For nLoop As Integer = 1 To oPlot.NumGraphs
            oPlot.GetGraph(nLoop).Draw(fOri_X, fOri_Y, fWidth, fHeight, nStartRec, nEndRec)
        Next
    End Sub

    ''' <summary>
    ''' True when the candidate is formed and atRecent already holds a formed entry with the same
    ''' pattern name, compared without case, and the same term. A non-formed candidate or an empty
    ''' list gives False, so this test never filters such entries out.
    ''' </summary>
    Private Function MostRecentFormed(ByVal tCompAssistInfo As TypeAssistantInfo, ByVal atRecent() As TypeAssistantInfo) As Boolean
        Dim tAssistInfo As TypeAssistantInfo
        Dim nLocalLoop As Integer

        If tCompAssistInfo.nPatternType <> CPatternBase.enuPatternType.enuPatternFormed Then Exit Function
        If atRecent Is Nothing Then Exit Function
        For nLocalLoop = 0 To atRecent.Length - 1
            tAssistInfo = atRecent(nLocalLoop)

            'dont compare alerts that are senior. where no pattern result.
            If tAssistInfo.nPatternType = CPatternBase.enuPatternType.enuPatternFormed Then
                If StrComp(tAssistInfo.sPatternName, tCompAssistInfo.sPatternName, CompareMethod.Text) = 0 And _
                    tAssistInfo.nTerm = tCompAssistInfo.nTerm Then
                    Return True
                End If
            End If
        Next nLocalLoop
    End Function

    ''' <summary>
    ''' Builds a polyline through pivot highs and lows for the configured pivot term. The pivot
    ''' calculation supplies, for each record, a high-pivot record index (array 0) and a low-pivot
    ''' record index (array 1). A point is written whenever either value grows, and a simultaneous
    ''' pair is ordered so that highs and lows alternate.
    ''' </summary>
    Public Sub InitializePivotsPlot()
        Dim sNativeSig As String = String.Empty

        Try
            ' A single weight of 1 is passed to the pivot calculation.
            Dim nWeights() As Single = {1}
            Dim fPivotPrice() As Single                             'tracks the price levels of each pivot
            Dim nPivotRecords() As Integer                          'tracks the record of each pivot
            Dim nPivotHighRec() As Integer
            Dim nPivotLowRec() As Integer
            Dim nNewDataRec As Integer
            Dim nRealPivotCount As Integer
            Dim nLastHighRec As Integer
            Dim nLastLowRec As Integer
            Dim oPivots As CCalculationsBase

            If mtPlotSettings.nPivotTerm = enuTerm.enuTermNone Then Exit Sub
            ' Needs at least one record, because the plot's name uses the first record's date.
            If moDP Is Nothing OrElse CType(moDP, CNSDPBase).NumRec <= 0 Then Exit Sub

            'set up a system plot to represent the pivots
            moPivotPlot = SetupSystemPlot("PivotPoints", "None", CType(moDP, CNSDPBase).Date(0), "CPatternPlotManager", moDP)

            'get the high and low pivot records for the pivot term.
            oPivots = moDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, mtPlotSettings.nPivotTerm, nWeights)
            ' Both arrays are indexed by record in the loop below, so each must hold at least
            ' NumRec entries.
            nPivotHighRec = oPivots.ArrayIntegerData(0)
            nPivotLowRec = oPivots.ArrayIntegerData(1)

            ' The arrays get one more element than the larger upper bound.
            nRealPivotCount = CInt(IIf(UBound(nPivotHighRec) > UBound(nPivotLowRec), UBound(nPivotHighRec), UBound(nPivotLowRec)))
            ReDim nPivotRecords(nRealPivotCount)
            ReDim fPivotPrice(nRealPivotCount)

            ' From here nRealPivotCount counts the points written, and -1 marks that no high, or
            ' no low, has been seen yet.
            nRealPivotCount = 0
            nLastHighRec = -1
            nLastLowRec = -1

            'if there are only highs in the array, just get all the highs.
            'if there are only lows in the array just get all the lows.
            For nNewDataRec = 0 To CType(moDP, CNSDPBase).NumRec - 1
                'if we have both a new high and a new low
                If nPivotHighRec(nNewDataRec) > nLastHighRec And nPivotLowRec(nNewDataRec) > nLastLowRec Then
                    'if the last high pivot is more recent than the last low
                    If nLastHighRec > nLastLowRec Then

                        'pivot is a low
                        nLastLowRec = nPivotLowRec(nNewDataRec)
                        ' When both grow at once, the older type goes first. If the last high is
                        ' newer than the last low, the low is written before the high; otherwise
                        ' the high comes first.
                        If nLastHighRec > -1 And nLastLowRec > -1 Then
                            nPivotRecords(nRealPivotCount) = nLastLowRec
                            fPivotPrice(nRealPivotCount) = CType(moDP, CNSDPBase).Low(nLastLowRec)
                            nRealPivotCount = nRealPivotCount + 1
                        End If

                        'pivot is a high
                        nLastHighRec = nPivotHighRec(nNewDataRec)
                        If nLastHighRec > -1 And nLastLowRec > -1 Then
                            nPivotRecords(nRealPivotCount) = nLastHighRec
                            fPivotPrice(nRealPivotCount) = CType(moDP, CNSDPBase).High(nLastHighRec)
                            nRealPivotCount = nRealPivotCount + 1
                        End If
                    Else
                        'pivot is a high
                        nLastHighRec = nPivotHighRec(nNewDataRec)
                        If nLastHighRec > -1 And nLastLowRec > -1 Then
                            nPivotRecords(nRealPivotCount) = nLastHighRec
                            fPivotPrice(nRealPivotCount) = CType(moDP, CNSDPBase).High(nLastHighRec)
                            nRealPivotCount = nRealPivotCount + 1
                        End If

                        'pivot is a low
                        nLastLowRec = nPivotLowRec(nNewDataRec)
                        If nLastHighRec > -1 And nLastLowRec > -1 Then
                            nPivotRecords(nRealPivotCount) = nLastLowRec
                            fPivotPrice(nRealPivotCount) = CType(moDP, CNSDPBase).Low(nLastLowRec)
                            nRealPivotCount = nRealPivotCount + 1
                        End If
                    End If
                ElseIf nPivotHighRec(nNewDataRec) > nLastHighRec Then
                    'only a new high pivot
                    nLastHighRec = nPivotHighRec(nNewDataRec)
                    ' No point is written until both a high and a low have been seen. Example: at
                    ' record 5 the high index becomes 3 while the low is still -1, so nothing is
                    ' written; when the low index becomes 6, (6, Low(6)) is the first point, and a
                    ' later high at 9 adds (9, High(9)).
                    If nLastHighRec > -1 And nLastLowRec > -1 Then
                        nPivotRecords(nRealPivotCount) = nLastHighRec
                        fPivotPrice(nRealPivotCount) = CType(moDP, CNSDPBase).High(nLastHighRec)
                        nRealPivotCount = nRealPivotCount + 1
                    End If
                ElseIf nPivotLowRec(nNewDataRec) > nLastLowRec Then
                    'only a new low pivot
                    nLastLowRec = nPivotLowRec(nNewDataRec)
                    ' A new low alone is written as soon as some high has been seen before it.
                    If nLastHighRec > -1 And nLastLowRec > -1 Then
                        nPivotRecords(nRealPivotCount) = nLastLowRec
                        fPivotPrice(nRealPivotCount) = CType(moDP, CNSDPBase).Low(nLastLowRec)
                        nRealPivotCount = nRealPivotCount + 1
                    End If
                End If
            Next nNewDataRec

            'plot pivot points as a polyline.
            moPivotPlot.PlotPricePolyLine(nPivotRecords, fPivotPrice, nRealPivotCount, 16736480, enuLineStyle.enuLineStyleSolid, 1)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeSig)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeSig, False)
        End Try
    End Sub

#End Region 'Internal Methods
End Class
