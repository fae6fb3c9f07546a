''' <summary>
''' The map view's user interface (IVTUserInterface), which the main program implements, made here
''' as the settings it holds: LoadUserPreferences reads them from the settings file
''' (goGlobals.goIni, section MapView) and SaveUserPreferences writes them there. Render and the
''' colour bar are counted.
''' </summary>
Friend Class CMadeUserInterface
    Implements IVTUserInterface

    ''' <summary>
    ''' The settings-file section shared by LoadUserPreferences and SaveUserPreferences. Both use
    ''' the same key names under it, so a value saved by one instance is read back by a new
    ''' instance, which MapPropertiesTests relies on.
    ''' </summary>
    Private Const SECTION As String = "MapView"
    ''' <summary>
    ''' Counts the calls to Render. The map properties test changes a setting on the form and then
    ''' expects this to be above zero.
    ''' </summary>
    Friend Renders As Integer
    ''' <summary>
    ''' Holds the array last handed to SetTranslateColors, and stays Nothing until that is called.
    ''' </summary>
    Friend TranslateColors() As Integer
    ''' <summary>
    ''' The plane colour starts at 40 for each channel. PlaneGetColor hands it out and PlaneSetColor
    ''' replaces it. It is neither loaded from nor saved to the settings file.
    ''' </summary>
    Private mnPlaneR As Byte = 40, mnPlaneG As Byte = 40, mnPlaneB As Byte = 40

    ''' <summary>
    ''' Read-only with no initializer and never assigned here, so these three always return their
    ''' type's default: the enum's zero value or False.
    ''' </summary>
    Public ReadOnly Property PatternPower As enuPatternPower Implements IVTUserInterface.PatternPower
    Public ReadOnly Property FocusListGroupsOnly As Boolean Implements IVTUserInterface.FocusListGroupsOnly
    Public ReadOnly Property FocusList2GroupsOnly As Boolean Implements IVTUserInterface.FocusList2GroupsOnly
    ''' <summary>
    ''' The initializers below are also the fallbacks when the settings file lacks a key. For
    ''' example, a fresh folder yields NumBlinkSeconds 5, MaxRadius 40, DisplayWorldGrid True and
    ''' SectorPlacement enuAuto, which the map properties test expects the form to show.
    ''' </summary>
    Public Property DisplayDebugColors As Boolean Implements IVTUserInterface.DisplayDebugColors
    Public Property AutoSortPlateCylinders As Boolean = True Implements IVTUserInterface.AutoSortPlateCylinders
    Public Property DisplayTooltips As Boolean = True Implements IVTUserInterface.DisplayTooltips
    Public Property DisplayExitSignals As Boolean = True Implements IVTUserInterface.DisplayExitSignals
    Public Property DisplayInTradeSignals As Boolean = True Implements IVTUserInterface.DisplayInTradeSignals
    Public Property DisplayNewSignals As Boolean = True Implements IVTUserInterface.DisplayNewSignals
    Public Property DisplayReinforcedSignals As Boolean = True Implements IVTUserInterface.DisplayReinforcedSignals
    Public Property D3DAmbientLight As Integer = 128 Implements IVTUserInterface.D3DAmbientLight
    Public Property TextColor As Integer = &HFFFFFF Implements IVTUserInterface.TextColor
    Public Property ControlColor As Integer = &H404040 Implements IVTUserInterface.ControlColor
    Public Property ControlTextColor As Integer = &HFFFFFF Implements IVTUserInterface.ControlTextColor
    Public Property GridColor As Integer = &H808080 Implements IVTUserInterface.GridColor
    Public Property SectorColor As Integer = &H808080 Implements IVTUserInterface.SectorColor
    Public Property SectorBodyColor As Integer = &H606060 Implements IVTUserInterface.SectorBodyColor
    Public Property SectorTextColor As Integer = &HFFFFFF Implements IVTUserInterface.SectorTextColor
    Public Property LongSignalColor As Integer = &HFF00 Implements IVTUserInterface.LongSignalColor
    Public Property ShortSignalColor As Integer = &HFF Implements IVTUserInterface.ShortSignalColor
    Public Property SectorPlacement As enuSectorPlacement = enuSectorPlacement.enuAuto Implements IVTUserInterface.SectorPlacement
    Public Property SectorMaxRows As Integer = 3 Implements IVTUserInterface.SectorMaxRows
    Public Property SectorMaxCols As Integer = 3 Implements IVTUserInterface.SectorMaxCols
    Public Property MaxRadius As Short = 40 Implements IVTUserInterface.MaxRadius
    Public Property GroupSpacingX As Short = 10 Implements IVTUserInterface.GroupSpacingX
    Public Property GroupSpacingY As Short = 10 Implements IVTUserInterface.GroupSpacingY
    ''' <summary>
    ''' No initializer, so this is 0. Like the other colours, it is not part of the loaded or saved
    ''' preferences.
    ''' </summary>
    Public Property BackgroundColor As Integer Implements IVTUserInterface.BackgroundColor
    Public Property Opaqueness As Single = 1 Implements IVTUserInterface.Opaqueness
    Public Property PlaneOpaqueness As Single = 1 Implements IVTUserInterface.PlaneOpaqueness
    Public Property GroupOpaqueness As Single = 1 Implements IVTUserInterface.GroupOpaqueness
    Public Property ChartBookOpaqueness As Single = 1 Implements IVTUserInterface.ChartBookOpaqueness
    Public Property DisplayWorldGrid As Boolean = True Implements IVTUserInterface.DisplayWorldGrid
    Public Property TextVisible As Boolean = True Implements IVTUserInterface.TextVisible
    Public Property FocusListVisible As Boolean Implements IVTUserInterface.FocusListVisible
    Public Property FocusList2Visible As Boolean Implements IVTUserInterface.FocusList2Visible
    Public Property MouseInfoEnabled As Boolean = True Implements IVTUserInterface.MouseInfoEnabled
    Public Property NumBlinkSeconds As Integer = 5 Implements IVTUserInterface.NumBlinkSeconds
    Public Property CylinderShape As Short Implements IVTUserInterface.CylinderShape
    Public Property GroupShape As Short Implements IVTUserInterface.GroupShape
    Public Property BackgroundImageEnabled As Boolean Implements IVTUserInterface.BackgroundImageEnabled
    Public Property BackgroundImage As String = "" Implements IVTUserInterface.BackgroundImage
    Public Property ControlTexture As String = "Classic" Implements IVTUserInterface.ControlTexture

    ''' <summary>
    ''' Each key is read with the property's current value as its default, so a missing key keeps
    ''' the initializer's value. Only these seventeen properties are read; the colours and the other
    ''' opaqueness values keep their initial values.
    ''' </summary>
    Public Sub LoadUserPreferences() Implements IVTUserInterface.LoadUserPreferences
        With goGlobals.goIni
            AutoSortPlateCylinders = .LoadData(SECTION, "AutoSortPlateCylinders", AutoSortPlateCylinders)
            DisplayWorldGrid = .LoadData(SECTION, "DisplayWorldGrid", DisplayWorldGrid)
            TextVisible = .LoadData(SECTION, "TextVisible", TextVisible)
            MouseInfoEnabled = .LoadData(SECTION, "MouseInfoEnabled", MouseInfoEnabled)
            DisplayTooltips = .LoadData(SECTION, "DisplayTooltips", DisplayTooltips)
            NumBlinkSeconds = .LoadData(SECTION, "NumBlinkSeconds", NumBlinkSeconds)
            MaxRadius = .LoadData(SECTION, "MaxRadius", MaxRadius)
            GroupSpacingX = .LoadData(SECTION, "GroupSpacingX", GroupSpacingX)
            GroupSpacingY = .LoadData(SECTION, "GroupSpacingY", GroupSpacingY)
            ' The enum is stored as an Integer. The default is passed through CInt and the result
            ' is cast back, matching the CInt write in SaveUserPreferences. A saved 4-row layout
            ' therefore comes back as enuMaxRows.
            SectorPlacement = CType(.LoadData(SECTION, "SectorPlacement", CInt(SectorPlacement)), enuSectorPlacement)
            SectorMaxRows = .LoadData(SECTION, "SectorMaxRows", SectorMaxRows)
            SectorMaxCols = .LoadData(SECTION, "SectorMaxCols", SectorMaxCols)
            CylinderShape = .LoadData(SECTION, "CylinderShape", CylinderShape)
            GroupShape = .LoadData(SECTION, "GroupShape", GroupShape)
            ControlTexture = .LoadData(SECTION, "ControlTexture", ControlTexture)
            Opaqueness = .LoadData(SECTION, "Opaqueness", Opaqueness)
            BackgroundImageEnabled = .LoadData(SECTION, "BackgroundImageEnabled", BackgroundImageEnabled)
        End With
    End Sub

    ''' <summary>
    ''' Writes the same seventeen keys that LoadUserPreferences reads, so a save followed by a load
    ''' on a new instance reproduces these values.
    ''' </summary>
    Public Sub SaveUserPreferences() Implements IVTUserInterface.SaveUserPreferences
        With goGlobals.goIni
            .SaveData(SECTION, "AutoSortPlateCylinders", AutoSortPlateCylinders)
            .SaveData(SECTION, "DisplayWorldGrid", DisplayWorldGrid)
            .SaveData(SECTION, "TextVisible", TextVisible)
            .SaveData(SECTION, "MouseInfoEnabled", MouseInfoEnabled)
            .SaveData(SECTION, "DisplayTooltips", DisplayTooltips)
            .SaveData(SECTION, "NumBlinkSeconds", NumBlinkSeconds)
            .SaveData(SECTION, "MaxRadius", MaxRadius)
            .SaveData(SECTION, "GroupSpacingX", GroupSpacingX)
            .SaveData(SECTION, "GroupSpacingY", GroupSpacingY)
            .SaveData(SECTION, "SectorPlacement", CInt(SectorPlacement))
            .SaveData(SECTION, "SectorMaxRows", SectorMaxRows)
            .SaveData(SECTION, "SectorMaxCols", SectorMaxCols)
            .SaveData(SECTION, "CylinderShape", CylinderShape)
            .SaveData(SECTION, "GroupShape", GroupShape)
            .SaveData(SECTION, "ControlTexture", ControlTexture)
            .SaveData(SECTION, "Opaqueness", Opaqueness)
            .SaveData(SECTION, "BackgroundImageEnabled", BackgroundImageEnabled)
        End With
    End Sub

    Public Sub InitializeTransformUI(ByVal bCreateControls As Boolean) Implements IVTUserInterface.InitializeTransformUI
    End Sub

    ''' <summary>
    ''' Only counts the call in Renders and always returns 0, so callers see the same result on
    ''' every call.
    ''' </summary>
    Public Function Render() As Integer Implements IVTUserInterface.Render
        Renders += 1
        Return 0
    End Function

    Public Sub LoadClockSettings(ByVal sKey As String) Implements IVTUserInterface.LoadClockSettings
    End Sub

    ''' <summary>
    ''' The three ByRef arguments receive the stored channels, starting as 40, 40, 40 until
    ''' PlaneSetColor changes them.
    ''' </summary>
    Public Sub PlaneGetColor(ByRef nR As Byte, ByRef nG As Byte, ByRef nB As Byte) Implements IVTUserInterface.PlaneGetColor
        nR = mnPlaneR : nG = mnPlaneG : nB = mnPlaneB
    End Sub

    Public Sub PlaneSetColor(ByVal nR As Byte, ByVal nG As Byte, ByVal nB As Byte) Implements IVTUserInterface.PlaneSetColor
        mnPlaneR = nR : mnPlaneG = nG : mnPlaneB = nB
    End Sub

    ''' <summary>
    ''' Keeps the caller's array itself rather than a copy, because assigning an array variable
    ''' copies only the reference. Later changes the caller makes to that array therefore show in
    ''' TranslateColors.
    ''' </summary>
    Public Sub SetTranslateColors(ByRef alColors() As Integer) Implements IVTUserInterface.SetTranslateColors
        TranslateColors = alColors
    End Sub
End Class
