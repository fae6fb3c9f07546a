' Partial options form that holds the INI section and key names it uses for stored settings, a few
' per-instance option fields, its constructor and disposal logic, and the WithEvents control
' fields that the designer-generated part of the class fills in. The constructor must call
' MyBase.New before InitializeComponent, and the controls exist only after InitializeComponent has
' run. Dispose releases the components container before handing off to the base form.
#Region "Imports"

Imports ZenveLor
Imports VelnoMex.modAppUtils

#End Region

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<ComClass("A71C2F04-8D6D-4769-9E40-30ACEAB13E76", "2768D12E-2E27-462C-A091-E1D31B3830E0")> _
Partial Public Class frmOptions
	Inherits ZenveLor.frmBase

#Region "ChartMode Constants"
	''' <summary>
	''' Friend, so other code in the assembly can read and write the same section. The item
	''' constants without a modifier are Private to this class.
	''' </summary>
	Friend Const INI_SECT_OPTIONS As String = "Options"
	''' <summary>
	''' These strings are the literal key text, so changing one changes which stored entry is
	''' matched.
	''' </summary>
	Const INI_ITEM_ShowTipOfTheDay As String = "Show Tips at Startup"
	Const INI_ITEM_AutoStartLoop As String = "Loop Starts Automatically"
	Const INI_ITEM_SHOW_PATTERNS_MENU As String = "Show Patterns Menu"

	'Chart Market Area
	Const INI_ITEM_DEFAULTEXCHANGE As String = "Default Exchange"
	''' <summary>
	''' The exchange name has its own key beside the exchange, so the two values are kept as
	''' separate entries.
	''' </summary>
	Const INI_ITEM_DEFAULTEXCHANGENAME As String = "Default Exchange Name"
	Const INI_ITEM_DEFAULTCOUNTRY As String = "Default Country"
	''' <summary>
	''' Friend, like INI_SECT_OPTIONS, so this key can be shared with the rest of the assembly.
	''' </summary>
	Friend Const INI_ITEM_AUTOCHARTTEMPLATE As String = "AutoChartTemplate"

	'Signal Settings Group (of INI file)
	Private Const INI_SECT_SIG_SETTINGS As String = "Signal Settings"
	''' <summary>
	''' This key goes with INI_SECT_SIG_SETTINGS above, not with the Options section.
	''' </summary>
	Private Const INI_ITEM_SIG_TOLERANCE As String = "New Signal Tolerance"

	'Focus List Group (of INI file)

	'Vti General option group (of INI file)
	Private Const INI_SECT_GENERAL As String = "General"
	''' <summary>
	''' Starts with a backslash so that it can be appended directly to a folder path without a
	''' separator, the same way AppPath is joined in msBrokerageDBPath.
	''' </summary>
	Const QUICKSTARTEXE As String = "\Tutorials\Intro.exe"
#End Region

#Region "Variables"
	''' <summary>
	''' Section names are grouped here. Each one names a separate block of keys in the INI file.
	''' </summary>
	Private Const INI_SECT_REMOTE As String = "Remote"
	Private Const INI_SECT_BROKERAGE As String = "Brokerage Options"
	Private Const INI_SECT_MULTIWINDOW As String = "MULTIWINDOW"

	Private Const INI_SECT_DATA As String = "Data Settings"
	Private Const INI_SECT_DATA_OPTIONS As String = "Data Options"

	''' <summary>
	''' Public, unlike the other section names, so code outside the assembly can see it.
	''' </summary>
	Public Const INI_SECT_GROUPVIEW As String = "TabGroupView"

	''' <summary>
	''' The initializer runs for each new form, after MyBase.New and before InitializeComponent. The
	''' path therefore uses whatever AppPath returns at that moment.
	''' </summary>
	Dim msBrokerageDBPath As String = AppPath & "\Brokerage\Brokerage.otd"
	''' <summary>
	''' Starts with the structure's default field values until something assigns it.
	''' </summary>
	Dim mtGroupSignalSettings As TypeGroupTraderSettings
	Dim mbStartWithPlayback As Boolean
	Dim mnVotingMethod As enuGroupVotingMethod
	Dim mbFilteringEnabled As Boolean

#End Region

#Region "Constructor"
	''' <summary>
	''' VB requires MyBase.New as the first statement. The field initializers run right after it.
	''' </summary>
	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		' Sets the field to the same value a Boolean already defaults to, which states the
		' starting state explicitly.
		mbStartWithPlayback = False
	End Sub
#End Region

#Region "Dispose"
	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		' Only an explicit Dispose call passes True. On that path the owned components are
		' released here.
		If disposing Then
			' The components container can stay Nothing, so the check avoids calling Dispose on a
			' null reference.
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		' The base form is disposed on every path, whether disposing is True or False.
		MyBase.Dispose(disposing)
	End Sub

	''' <summary>
	''' This is the container whose Dispose is called above when it is not Nothing.
	''' </summary>
	Private components As System.ComponentModel.IContainer

	''' <summary>
	''' WithEvents lets Handles clauses on these fields attach event handlers, and those handlers
	''' move along if the field is reassigned.
	''' </summary>
	Friend WithEvents fraMTCZoom As System.Windows.Forms.GroupBox
	Friend WithEvents lblMTCNumRecIncrement As System.Windows.Forms.Label
	Friend WithEvents chkMTCEnabled As System.Windows.Forms.CheckBox
	Friend WithEvents tabMultiWindow As System.Windows.Forms.TabPage
	Friend WithEvents cmbMultiWindowMap As System.Windows.Forms.ComboBox
	Friend WithEvents lblMultiWindowMap As System.Windows.Forms.Label
	Friend WithEvents cmbMultiWindowPositions As System.Windows.Forms.ComboBox
	Friend WithEvents cmbMultiWindowCharts As System.Windows.Forms.ComboBox
	Friend WithEvents lblMultiWindowPositions As System.Windows.Forms.Label
	Friend WithEvents lblMultiWindowCharts As System.Windows.Forms.Label
	''' <summary>
	''' Label1, TabPage1 and GroupBox1 keep their default designer names.
	''' </summary>
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents optExtended As System.Windows.Forms.RadioButton
	Friend WithEvents optNormal As System.Windows.Forms.RadioButton
	Friend WithEvents fraLeadingIndicator As System.Windows.Forms.GroupBox
	Friend WithEvents lblViewMode As System.Windows.Forms.Label
	Friend WithEvents tabData As System.Windows.Forms.TabPage
	Friend WithEvents fraFiltering As System.Windows.Forms.GroupBox
	Friend WithEvents optDontFilterBadTicks As System.Windows.Forms.RadioButton
	Friend WithEvents optFilterBadTicksOT2008 As System.Windows.Forms.RadioButton
	Friend WithEvents optFilterBadTicksVT7 As System.Windows.Forms.RadioButton
	Friend WithEvents optFilterBadTicks As System.Windows.Forms.RadioButton
	Friend WithEvents fraOmniData As System.Windows.Forms.GroupBox
	Friend WithEvents chkAutoFundDistributions As System.Windows.Forms.CheckBox
	Friend WithEvents chkAutoStockDividends As System.Windows.Forms.CheckBox
	Friend WithEvents chkAutoStockSplits As System.Windows.Forms.CheckBox
	Friend WithEvents fraOptionsSettings As System.Windows.Forms.GroupBox
	''' <summary>
	''' NumericUpDown controls hold Decimal values within their Minimum and Maximum range.
	''' </summary>
	Friend WithEvents updownUpdateChainFrequency As System.Windows.Forms.NumericUpDown
	Friend WithEvents lblUpdateChainSeconds As System.Windows.Forms.Label
	Friend WithEvents lblUpdateChainFrequency As System.Windows.Forms.Label
	Friend WithEvents chkDisableZoomWithSymDblClick As System.Windows.Forms.CheckBox
	Friend WithEvents fraOptionsModelingData As System.Windows.Forms.GroupBox
	Friend WithEvents optModelingDataFirstUse As System.Windows.Forms.RadioButton
	Friend WithEvents optModelingDataManual As System.Windows.Forms.RadioButton
	Friend WithEvents optModelingDataWhenOpenProfile As System.Windows.Forms.RadioButton
	Friend WithEvents fraInteraction As System.Windows.Forms.GroupBox
	Friend WithEvents chkEnableSymbolTargeting As System.Windows.Forms.CheckBox
	Friend WithEvents fraSynchCrossHairs As System.Windows.Forms.GroupBox
	Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
	Friend WithEvents chkShowOmniVestAccounts As System.Windows.Forms.CheckBox
	Friend WithEvents fraOmniScanSettings As System.Windows.Forms.GroupBox
	Friend WithEvents Label2 As System.Windows.Forms.Label
	Friend WithEvents numScanTradingDays As System.Windows.Forms.NumericUpDown
	Friend WithEvents optScanRecent As System.Windows.Forms.RadioButton
	Friend WithEvents optScanLastTradingDay As System.Windows.Forms.RadioButton
	Friend WithEvents optScanAll As System.Windows.Forms.RadioButton
	Friend WithEvents chkSyncMarketScans As System.Windows.Forms.CheckBox
	Friend WithEvents fraChartTabs As System.Windows.Forms.GroupBox
	Friend WithEvents chkNewsFundamentals As System.Windows.Forms.CheckBox
	Friend WithEvents fraMarketSymbol As System.Windows.Forms.GroupBox
	Friend WithEvents lblMarketSymbol As System.Windows.Forms.Label
	Friend WithEvents txtMarketSymbol As System.Windows.Forms.TextBox
	Friend WithEvents chkEnableChartTabs As System.Windows.Forms.CheckBox
	Friend WithEvents chkDisableCrossHairs As System.Windows.Forms.CheckBox
	Friend WithEvents chkSyncChrosshairs As System.Windows.Forms.CheckBox
	Friend WithEvents cmbFontSize As System.Windows.Forms.ComboBox
	Friend WithEvents lblFontSize As System.Windows.Forms.Label
	Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
	Friend WithEvents chkDownloadHistoricalFundamentalData As System.Windows.Forms.CheckBox
	Friend WithEvents chkDownloadCurrentFundamentalData As System.Windows.Forms.CheckBox
	Friend WithEvents chkDownloadPremiumSubscriptions As System.Windows.Forms.CheckBox
	Friend WithEvents chkDownloadOptionsModelingData As System.Windows.Forms.CheckBox
	''' <summary>
	''' This is the last control field. All of these fields are Nothing until InitializeComponent
	''' runs.
	''' </summary>
	Friend WithEvents chkRunAnalysisRegardlessOfNewTick As System.Windows.Forms.CheckBox
#End Region

End Class
