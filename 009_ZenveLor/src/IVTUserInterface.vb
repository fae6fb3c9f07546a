''' <summary>
''' Declares the display preferences of the 3D view: load and save calls, rendering, clock settings,
''' and one property per option on the Options form tabs, ranging from signal display and colours
''' through layout and opacity to experimental shapes and textures.
''' </summary>
<System.Runtime.InteropServices.Guid("BD59EE46-DA5A-4E00-B47E-C44F24AD245E")> _
Public Interface IVTUserInterface

   ''' <summary>Current Pattern level</summary>
   ReadOnly Property PatternPower() As enuPatternPower
   ReadOnly Property FocusListGroupsOnly() As Boolean
   ReadOnly Property FocusList2GroupsOnly() As Boolean

   Sub LoadUserPreferences()
   Sub SaveUserPreferences()
   Sub InitializeTransformUI(ByVal bCreateControls As Boolean)
   ''' <summary>
   ''' Render returns an Integer whose meaning the declaration does not fix.
   ''' </summary>
   Function Render() As Integer
   Sub LoadClockSettings(ByVal sKey As String)

   'Preferences
#Region "VT4 Preferences"

#Region "Options Form Properties"


   'Display Tab
   Property DisplayDebugColors() As Boolean
   Property AutoSortPlateCylinders() As Boolean
   Property DisplayTooltips() As Boolean


   'Exit Tab
   Property DisplayExitSignals() As Boolean
   Property DisplayInTradeSignals() As Boolean
   Property DisplayNewSignals() As Boolean
   Property DisplayReinforcedSignals() As Boolean


   'Look Tab
   Property D3DAmbientLight() As Integer
   Property TextColor() As Integer
   Property ControlColor() As Integer
   Property ControlTextColor() As Integer
   Property GridColor() As Integer
   Property SectorColor() As Integer
   Property SectorBodyColor() As Integer
   Property SectorTextColor() As Integer
   Property LongSignalColor() As Integer
   Property ShortSignalColor() As Integer

   Property SectorPlacement() As enuSectorPlacement
   Property SectorMaxRows() As Integer
   Property SectorMaxCols() As Integer
   Property MaxRadius() As Short
   Property GroupSpacingX() As Short
   Property GroupSpacingY() As Short

   Property BackgroundColor() As Integer
   ''' <summary>
   ''' The opacity values are Singles, and the declaration enforces no range on them.
   ''' </summary>
   Property Opaqueness() As Single
   Property PlaneOpaqueness() As Single
   Property GroupOpaqueness() As Single
   Property ChartBookOpaqueness() As Single
   Property DisplayWorldGrid() As Boolean

   'Text Tab
   Property TextVisible() As Boolean


   'Focus List Tab
   Property FocusListVisible() As Boolean
   Property FocusList2Visible() As Boolean
   Property MouseInfoEnabled() As Boolean
   Property NumBlinkSeconds() As Integer

   ''' <summary>
   ''' The colour components come out through ByRef Bytes, so each is limited to 0 to 255;
   ''' PlaneSetColor takes the same three by value.
   ''' </summary>
   Sub PlaneGetColor(ByRef nR As Byte, ByRef nG As Byte, ByRef nB As Byte)
   Sub PlaneSetColor(ByVal nR As Byte, ByVal nG As Byte, ByVal nB As Byte)
   ''' <summary>
   ''' The colour array is ByRef, so the implementer may both read it and replace it.
   ''' </summary>
   Sub SetTranslateColors(ByRef alColors() As Integer)

   'Experiment Tab
   Property CylinderShape() As Short
   Property GroupShape() As Short
   Property BackgroundImageEnabled() As Boolean
   Property BackgroundImage() As String
   Property ControlTexture() As String
#End Region

#End Region

End Interface
