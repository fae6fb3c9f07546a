' Keeps the map view's display settings as auto-properties with defaults, reads them from the
' MapView section of goGlobals.goIni and writes them back there, and passes focus-list visibility
' and pattern power through to the launch object and the main window. LoadUserPreferences and
' SaveUserPreferences use the same key strings, so every value saved can be read back. The plane
' colour is held outside the properties, as three bytes stored under PlaneColor0 to PlaneColor2.
' Render and the other drawing requests go to UpdateWorld in the main CWorld file, and the 3-D
' transform and clock hooks do nothing.
Option Strict Off
Option Explicit On

''' <summary>
''' The world is also the program's user interface (goUserInterface): the map view's settings,
''' kept in the user's preferences (goGlobals.goIni, section MapView), which the map options form
''' shows and changes; the focus lists as the main window shows them; and Render, which draws the
''' charts again (they stand in for the 3-D map, which is not rebuilt).
''' </summary>
Partial Public Class CWorld
    Implements IVTUserInterface

    ''' <summary>
    ''' Both load and save use this section name; changing it makes them read and write a different
    ''' section, so values stored under the old name are no longer read here.
    ''' </summary>
    Private Const SECTION_MAPVIEW As String = "MapView"
    ''' <summary>
    ''' Red, green and blue in indexes 0, 1 and 2, as PlaneGetColor reads them. The load and save
    ''' loops index 0 to 2, so the array must keep exactly three elements; PlaneSetColor keeps that.
    ''' </summary>
    Private mabyPlaneColor() As Byte = {255, 255, 255}
    ''' <summary>
    ''' Stays Nothing until SetTranslateColors runs; nothing in this file reads it.
    ''' </summary>
    Private malTranslateColors() As Integer

    Public ReadOnly Property PatternPower() As enuPatternPower Implements IVTUserInterface.PatternPower
        Get
            ' The launch object must implement IOTProcessCallback; if it does not, CType throws
            ' InvalidCastException here and in FocusListVisible.
            Return CType(moLaunch, IOTProcessCallback).GetPatternPower()
        End Get
    End Property

    ''' <summary>The focus list shows symbols (under their groups), never groups alone; so does the second list.</summary>
    Public ReadOnly Property FocusListGroupsOnly() As Boolean Implements IVTUserInterface.FocusListGroupsOnly
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property FocusList2GroupsOnly() As Boolean Implements IVTUserInterface.FocusList2GroupsOnly
        Get
            Return False
        End Get
    End Property

    Public Property FocusListVisible() As Boolean Implements IVTUserInterface.FocusListVisible
        Get
            ' The visible state lives in the launch object, not in this class, so the getter and
            ' setter always go through it.
            Return CType(moLaunch, IOTProcessCallback).FLVisible
        End Get
        Set(ByVal bVisible As Boolean)
            CType(moLaunch, IOTProcessCallback).FLVisible = bVisible
        End Set
    End Property

    ''' <summary>The second list (the selected group's symbols), as the main window's View menu shows it.</summary>
    Public Property FocusList2Visible() As Boolean Implements IVTUserInterface.FocusList2Visible
        Get
            ' AndAlso short-circuits, so with no main window the getter gives False instead of
            ' dereferencing Nothing; the setter below drops the value in that case.
            Return Not moLaunch.Main Is Nothing AndAlso moLaunch.Main.UI.mnuViewList2Checked
        End Get
        Set(ByVal bVisible As Boolean)
            If Not moLaunch.Main Is Nothing Then moLaunch.Main.UI.mnuViewList2Checked = bVisible
        End Set
    End Property

    ''' <summary>
    ''' The initializers are the defaults in effect until LoadUserPreferences runs.
    ''' DisplayDebugColors is the one property here that load and save leave out, so it starts as
    ''' False in each session.
    ''' </summary>
    Public Property DisplayDebugColors As Boolean Implements IVTUserInterface.DisplayDebugColors
    Public Property AutoSortPlateCylinders As Boolean = True Implements IVTUserInterface.AutoSortPlateCylinders
    Public Property DisplayTooltips As Boolean = True Implements IVTUserInterface.DisplayTooltips
    Public Property DisplayExitSignals As Boolean Implements IVTUserInterface.DisplayExitSignals
    Public Property DisplayInTradeSignals As Boolean Implements IVTUserInterface.DisplayInTradeSignals
    Public Property DisplayNewSignals As Boolean = True Implements IVTUserInterface.DisplayNewSignals
    Public Property DisplayReinforcedSignals As Boolean Implements IVTUserInterface.DisplayReinforcedSignals
    ''' <summary>
    ''' RGB puts red in the low byte, so RGB(64, 64, 64) is 64 + 64*256 + 64*65536 = 4210752.
    ''' </summary>
    Public Property D3DAmbientLight As Integer = RGB(64, 64, 64) Implements IVTUserInterface.D3DAmbientLight
    ''' <summary>
    ''' These hex literals have FF in the top byte, so as Integer they are negative; &amp;HFFFFFFFF,
    ''' for instance, is -1.
    ''' </summary>
    Public Property TextColor As Integer = &HFF800000 Implements IVTUserInterface.TextColor
    Public Property ControlColor As Integer = &HFFA0A0A0 Implements IVTUserInterface.ControlColor
    Public Property ControlTextColor As Integer = &HFF000000 Implements IVTUserInterface.ControlTextColor
    Public Property GridColor As Integer = &HFF303030 Implements IVTUserInterface.GridColor
    Public Property SectorColor As Integer = &HFF808080 Implements IVTUserInterface.SectorColor
    Public Property SectorBodyColor As Integer = &HFF606060 Implements IVTUserInterface.SectorBodyColor
    Public Property SectorTextColor As Integer = &HFFFFFFFF Implements IVTUserInterface.SectorTextColor
    ''' <summary>
    ''' Stored as its integer value (see the save below) and cast back on load; CType to an enum
    ''' does not check the value, so any stored integer comes back even if it names no member.
    ''' </summary>
    Public Property SectorPlacement As enuSectorPlacement = enuSectorPlacement.enuAuto Implements IVTUserInterface.SectorPlacement
    Public Property SectorMaxRows As Integer = 3 Implements IVTUserInterface.SectorMaxRows
    Public Property SectorMaxCols As Integer = 3 Implements IVTUserInterface.SectorMaxCols
    Public Property MaxRadius As Short = 40 Implements IVTUserInterface.MaxRadius
    Public Property GroupSpacingX As Short = 10 Implements IVTUserInterface.GroupSpacingX
    Public Property GroupSpacingY As Short = 10 Implements IVTUserInterface.GroupSpacingY
    Public Property BackgroundColor As Integer = &HFFDCDCF0 Implements IVTUserInterface.BackgroundColor
    ''' <summary>
    ''' The opacities are used as loaded; nothing in this file limits them to a range.
    ''' </summary>
    Public Property Opaqueness As Single = 0.45 Implements IVTUserInterface.Opaqueness
    Public Property PlaneOpaqueness As Single = 0.8 Implements IVTUserInterface.PlaneOpaqueness
    Public Property GroupOpaqueness As Single = 0.2 Implements IVTUserInterface.GroupOpaqueness
    Public Property ChartBookOpaqueness As Single = 0.8 Implements IVTUserInterface.ChartBookOpaqueness
    Public Property DisplayWorldGrid As Boolean = True Implements IVTUserInterface.DisplayWorldGrid
    Public Property TextVisible As Boolean Implements IVTUserInterface.TextVisible
    Public Property MouseInfoEnabled As Boolean = True Implements IVTUserInterface.MouseInfoEnabled
    Public Property NumBlinkSeconds As Integer = 60 Implements IVTUserInterface.NumBlinkSeconds
    Public Property CylinderShape As Short Implements IVTUserInterface.CylinderShape
    Public Property GroupShape As Short Implements IVTUserInterface.GroupShape
    Public Property BackgroundImageEnabled As Boolean Implements IVTUserInterface.BackgroundImageEnabled
    Public Property BackgroundImage As String = String.Empty Implements IVTUserInterface.BackgroundImage
    Public Property ControlTexture As String = "Classic" Implements IVTUserInterface.ControlTexture

    ''' <summary>
    ''' Each line passes the property's current value as LoadData's third argument. On a first load
    ''' those are the initializers above; on a later load they are whatever the properties hold by
    ''' then.
    ''' </summary>
    Public Sub LoadUserPreferences() Implements IVTUserInterface.LoadUserPreferences
        With goGlobals.goIni
            AutoSortPlateCylinders = .LoadData(SECTION_MAPVIEW, "AutoSortPlateCylinders", AutoSortPlateCylinders)
            DisplayTooltips = .LoadData(SECTION_MAPVIEW, "DisplayTooltips", DisplayTooltips)
            DisplayExitSignals = .LoadData(SECTION_MAPVIEW, "DisplayExitSignals", DisplayExitSignals)
            DisplayInTradeSignals = .LoadData(SECTION_MAPVIEW, "DisplayInTradeSignals", DisplayInTradeSignals)
            DisplayNewSignals = .LoadData(SECTION_MAPVIEW, "DisplayNewSignals", DisplayNewSignals)
            DisplayReinforcedSignals = .LoadData(SECTION_MAPVIEW, "DisplayReinforcedSignals", DisplayReinforcedSignals)
            D3DAmbientLight = .LoadData(SECTION_MAPVIEW, "D3DAmbientLight", D3DAmbientLight)
            TextColor = .LoadData(SECTION_MAPVIEW, "TextColor", TextColor)
            ControlColor = .LoadData(SECTION_MAPVIEW, "ControlColor", ControlColor)
            ControlTextColor = .LoadData(SECTION_MAPVIEW, "ControlTextColor", ControlTextColor)
            GridColor = .LoadData(SECTION_MAPVIEW, "GridColor", GridColor)
            SectorColor = .LoadData(SECTION_MAPVIEW, "SectorColor", SectorColor)
            SectorBodyColor = .LoadData(SECTION_MAPVIEW, "SectorBodyColor", SectorBodyColor)
            SectorTextColor = .LoadData(SECTION_MAPVIEW, "SectorTextColor", SectorTextColor)
            ' The enum is read as an integer, matching how SaveUserPreferences writes it, then
            ' cast back.
            SectorPlacement = CType(.LoadData(SECTION_MAPVIEW, "SectorPlacement", CInt(SectorPlacement)), enuSectorPlacement)
            SectorMaxRows = .LoadData(SECTION_MAPVIEW, "SectorMaxRows", SectorMaxRows)
            SectorMaxCols = .LoadData(SECTION_MAPVIEW, "SectorMaxCols", SectorMaxCols)
            ' Under Option Strict Off the loaded value is narrowed to Short at run time; a stored
            ' value outside -32768 to 32767 throws OverflowException, and the same holds for the
            ' spacing and shape values.
            MaxRadius = .LoadData(SECTION_MAPVIEW, "MaxRadius", MaxRadius)
            GroupSpacingX = .LoadData(SECTION_MAPVIEW, "GroupSpacingX", GroupSpacingX)
            GroupSpacingY = .LoadData(SECTION_MAPVIEW, "GroupSpacingY", GroupSpacingY)
            BackgroundColor = .LoadData(SECTION_MAPVIEW, "BackgroundColor", BackgroundColor)
            Opaqueness = .LoadData(SECTION_MAPVIEW, "Opaqueness", Opaqueness)
            PlaneOpaqueness = .LoadData(SECTION_MAPVIEW, "PlaneOpaqueness", PlaneOpaqueness)
            GroupOpaqueness = .LoadData(SECTION_MAPVIEW, "GroupOpaqueness", GroupOpaqueness)
            ChartBookOpaqueness = .LoadData(SECTION_MAPVIEW, "ChartBookOpaqueness", ChartBookOpaqueness)
            DisplayWorldGrid = .LoadData(SECTION_MAPVIEW, "DisplayWorldGrid", DisplayWorldGrid)
            TextVisible = .LoadData(SECTION_MAPVIEW, "TextVisible", TextVisible)
            MouseInfoEnabled = .LoadData(SECTION_MAPVIEW, "MouseInfoEnabled", MouseInfoEnabled)
            NumBlinkSeconds = .LoadData(SECTION_MAPVIEW, "NumBlinkSeconds", NumBlinkSeconds)
            CylinderShape = .LoadData(SECTION_MAPVIEW, "CylinderShape", CylinderShape)
            GroupShape = .LoadData(SECTION_MAPVIEW, "GroupShape", GroupShape)
            BackgroundImageEnabled = .LoadData(SECTION_MAPVIEW, "BackgroundImageEnabled", BackgroundImageEnabled)
            BackgroundImage = .LoadData(SECTION_MAPVIEW, "BackgroundImage", BackgroundImage)
            ControlTexture = .LoadData(SECTION_MAPVIEW, "ControlTexture", ControlTexture)
            ' The keys are PlaneColor0, PlaneColor1 and PlaneColor2. Each loaded value goes into
            ' the existing array, so this relies on the array having three elements.
            For nIndex As Integer = 0 To 2
                mabyPlaneColor(nIndex) = .LoadData(SECTION_MAPVIEW, "PlaneColor" & nIndex, mabyPlaneColor(nIndex))
            Next
        End With
    End Sub

    ''' <summary>
    ''' Mirrors LoadUserPreferences key for key. A setting added to one method needs the same key
    ''' string in the other, or it will not survive a restart.
    ''' </summary>
    Public Sub SaveUserPreferences() Implements IVTUserInterface.SaveUserPreferences
        With goGlobals.goIni
            .SaveData(SECTION_MAPVIEW, "AutoSortPlateCylinders", AutoSortPlateCylinders)
            .SaveData(SECTION_MAPVIEW, "DisplayTooltips", DisplayTooltips)
            .SaveData(SECTION_MAPVIEW, "DisplayExitSignals", DisplayExitSignals)
            .SaveData(SECTION_MAPVIEW, "DisplayInTradeSignals", DisplayInTradeSignals)
            .SaveData(SECTION_MAPVIEW, "DisplayNewSignals", DisplayNewSignals)
            .SaveData(SECTION_MAPVIEW, "DisplayReinforcedSignals", DisplayReinforcedSignals)
            .SaveData(SECTION_MAPVIEW, "D3DAmbientLight", D3DAmbientLight)
            .SaveData(SECTION_MAPVIEW, "TextColor", TextColor)
            .SaveData(SECTION_MAPVIEW, "ControlColor", ControlColor)
            .SaveData(SECTION_MAPVIEW, "ControlTextColor", ControlTextColor)
            .SaveData(SECTION_MAPVIEW, "GridColor", GridColor)
            .SaveData(SECTION_MAPVIEW, "SectorColor", SectorColor)
            .SaveData(SECTION_MAPVIEW, "SectorBodyColor", SectorBodyColor)
            .SaveData(SECTION_MAPVIEW, "SectorTextColor", SectorTextColor)
            ' Written as CInt so that the load above can read back a plain integer.
            .SaveData(SECTION_MAPVIEW, "SectorPlacement", CInt(SectorPlacement))
            .SaveData(SECTION_MAPVIEW, "SectorMaxRows", SectorMaxRows)
            .SaveData(SECTION_MAPVIEW, "SectorMaxCols", SectorMaxCols)
            .SaveData(SECTION_MAPVIEW, "MaxRadius", MaxRadius)
            .SaveData(SECTION_MAPVIEW, "GroupSpacingX", GroupSpacingX)
            .SaveData(SECTION_MAPVIEW, "GroupSpacingY", GroupSpacingY)
            .SaveData(SECTION_MAPVIEW, "BackgroundColor", BackgroundColor)
            .SaveData(SECTION_MAPVIEW, "Opaqueness", Opaqueness)
            .SaveData(SECTION_MAPVIEW, "PlaneOpaqueness", PlaneOpaqueness)
            .SaveData(SECTION_MAPVIEW, "GroupOpaqueness", GroupOpaqueness)
            .SaveData(SECTION_MAPVIEW, "ChartBookOpaqueness", ChartBookOpaqueness)
            .SaveData(SECTION_MAPVIEW, "DisplayWorldGrid", DisplayWorldGrid)
            .SaveData(SECTION_MAPVIEW, "TextVisible", TextVisible)
            .SaveData(SECTION_MAPVIEW, "MouseInfoEnabled", MouseInfoEnabled)
            .SaveData(SECTION_MAPVIEW, "NumBlinkSeconds", NumBlinkSeconds)
            .SaveData(SECTION_MAPVIEW, "CylinderShape", CylinderShape)
            .SaveData(SECTION_MAPVIEW, "GroupShape", GroupShape)
            .SaveData(SECTION_MAPVIEW, "BackgroundImageEnabled", BackgroundImageEnabled)
            .SaveData(SECTION_MAPVIEW, "BackgroundImage", BackgroundImage)
            .SaveData(SECTION_MAPVIEW, "ControlTexture", ControlTexture)
            For nIndex As Integer = 0 To 2
                ' With PlaneSetColor(10, 20, 30) called first, this loop writes PlaneColor0=10,
                ' PlaneColor1=20 and PlaneColor2=30.
                .SaveData(SECTION_MAPVIEW, "PlaneColor" & nIndex, mabyPlaneColor(nIndex))
            Next
        End With
    End Sub

    ''' <summary>The 3-D map's controls and clocks are not rebuilt: the charts need nothing made.</summary>
    Public Sub InitializeTransformUI(ByVal bCreateControls As Boolean) Implements IVTUserInterface.InitializeTransformUI
    End Sub

    ''' <summary>
    ''' The key is ignored; no clock settings are read.
    ''' </summary>
    Public Sub LoadClockSettings(ByVal sKey As String) Implements IVTUserInterface.LoadClockSettings
    End Sub

    ''' <summary>The charts are drawn again.</summary>
    Public Function Render() As Integer Implements IVTUserInterface.Render
        ' bForced=True makes UpdateWorld call Render on every chart window, not just
        ' RenderIfDirty. With no main window nothing is drawn.
        UpdateWorld(True)
        ' The result is always 0, whatever the drawing did.
        Return 0
    End Function

    Public Sub PlaneGetColor(ByRef nR As Byte, ByRef nG As Byte, ByRef nB As Byte) Implements IVTUserInterface.PlaneGetColor
        ' The ByRef parameters receive the bytes in red, green, blue order.
        nR = mabyPlaneColor(0) : nG = mabyPlaneColor(1) : nB = mabyPlaneColor(2)
    End Sub

    Public Sub PlaneSetColor(ByVal nR As Byte, ByVal nG As Byte, ByVal nB As Byte) Implements IVTUserInterface.PlaneSetColor
        ' A new three-element array replaces the old one, keeping the load and save loops within
        ' bounds.
        mabyPlaneColor = New Byte() {nR, nG, nB}
    End Sub

    ''' <summary>The transform's colour bar, which the map colours its symbols by.</summary>
    Public Sub SetTranslateColors(ByRef alColors() As Integer) Implements IVTUserInterface.SetTranslateColors
        ' Arrays are reference types, so this keeps the caller's own array: later changes the
        ' caller makes to its elements show here, and Nothing is stored as given.
        malTranslateColors = alColors
    End Sub

End Class
