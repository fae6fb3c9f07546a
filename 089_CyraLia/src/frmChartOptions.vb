' Declares the designer half of the chart options form, which inherits ZenveLor.frmBase. It holds
' three row-type label constants and private state for an initialization flag, a custom template
' name, a settings path and custom colors. It also keeps the plot being edited and its index,
' sorted lists of indicators, systems and stops, and DataTables for indicators, systems, stops,
' panes and heatmaps. Every control is declared WithEvents, so the tabs, grids, combo boxes, text
' boxes and buttons can raise events to handlers that use Handles clauses.
#Region "Imports"

Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports C1.Win.C1TrueDBGrid
Imports ZenveLor
Imports VTExchangeMgr110
Imports VelnoMex
Imports VTProcess110
Imports VTVotingEngine110
Imports System.ComponentModel
Imports VTUIControls110
Imports CyraLia.Controls

#End Region    ' Imports

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class frmChartOptions
    Inherits ZenveLor.frmBase

#Region "Member Variables"

    'Class variables
    Friend Const ROW_TYPE_PANE_TITLE As String = "Pane Title"
    ''' <summary>
    ''' These are Const, so the compiler copies their literal text into every site in the assembly
    ''' that refers to them, and editing a string here changes all those sites together.
    ''' </summary>
    Friend Const ROW_TYPE_AREA_TITLE As String = "Area Title"
    Friend Const ROW_TYPE_DATA As String = "Data"
    Private msCustomTemplate As String
    ''' <summary>
    ''' A Boolean field starts as False until code sets it, so it reads False before any
    ''' initialization runs.
    ''' </summary>
    Private mbInit As Boolean
    Private msSettingsPath As String
    ''' <summary>
    ''' Declared without a size, this array is Nothing until assigned, so any code that reads it has
    ''' to handle Nothing first.
    ''' </summary>
    Private manCustomColors() As Integer

    ''' <summary>
    ''' This field is Nothing until a plot is assigned, so callers need to check it before they
    ''' dereference it.
    ''' </summary>
    Private moEditedPlot As ZenveLor.CPlottableBase
    ''' <summary>
    ''' An Integer field defaults to 0, which is also a valid first index, so a value of 0 alone
    ''' does not show whether a plot is being edited.
    ''' </summary>
    Private mnEditedPlotIndex As Integer

    ''' <summary>
    ''' SortedList keeps its entries ordered by key and allows each key only once, and Add throws
    ''' ArgumentException when a key is already present.
    ''' </summary>
    Private mcolAllIndicators As System.Collections.SortedList
    Private mcolAllSystems As System.Collections.SortedList
    Private mcolAllStops As System.Collections.SortedList

    ''' <summary>
    ''' These tables start as Nothing and hold no columns or rows until code creates and fills them.
    ''' </summary>
    Private mdtIndicators As DataTable
    Private mdtSystems As DataTable
    Private mdtStops As DataTable
    Private mdtPanes As DataTable
    Private mdtHeatmaps As DataTable

#End Region

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' WithEvents compiles each field into a property, so assigning a new control instance detaches
    ''' Handles-bound handlers from the old instance and attaches them to the new one.
    ''' </summary>
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents tabsMain As System.Windows.Forms.TabControl
    Friend WithEvents tabIndicators As System.Windows.Forms.TabPage
    Friend WithEvents tabSystems As System.Windows.Forms.TabPage
    Friend WithEvents tabTrades As System.Windows.Forms.TabPage
    Friend WithEvents lblChartStyle As System.Windows.Forms.Label
    Friend WithEvents cmbChartStyle As System.Windows.Forms.ComboBox
    Friend WithEvents cmdSaveAs As System.Windows.Forms.Button
    Friend WithEvents ColorDialog1 As System.Windows.Forms.ColorDialog
    Friend WithEvents chkDefaultTemplate As System.Windows.Forms.CheckBox
    Friend WithEvents tabStatistics As System.Windows.Forms.TabPage
    Friend WithEvents lblRTStat1 As System.Windows.Forms.Label
    ''' <summary>
    ''' The field combo boxes and stat labels are declared out of numeric order, and declaration
    ''' order here has no effect on their screen position or tab order.
    ''' </summary>
    Friend WithEvents cmbField11 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbField12 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbField10 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbField14 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbField13 As System.Windows.Forms.ComboBox
    Friend WithEvents lblRTStat14 As System.Windows.Forms.Label
    Friend WithEvents lblRTStat13 As System.Windows.Forms.Label
    Friend WithEvents lblRTStat12 As System.Windows.Forms.Label
    Friend WithEvents lblRTStat11 As System.Windows.Forms.Label
    Friend WithEvents lblRTStat10 As System.Windows.Forms.Label
    Friend WithEvents lblRTStat9 As System.Windows.Forms.Label
    Friend WithEvents lblRTStat8 As System.Windows.Forms.Label
    Friend WithEvents lblRTStat7 As System.Windows.Forms.Label
    Friend WithEvents lblRTStat6 As System.Windows.Forms.Label
    Friend WithEvents lblRTStat5 As System.Windows.Forms.Label
    Friend WithEvents lblRTStat4 As System.Windows.Forms.Label
    Friend WithEvents lblRTStat2 As System.Windows.Forms.Label
    Friend WithEvents lblRTStat3 As System.Windows.Forms.Label
    Friend WithEvents chkShowExitCodes As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowEntryDelays As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowExitDelays As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowAllReinforcedSignals As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowStops As System.Windows.Forms.CheckBox
    Friend WithEvents cmdEditIndicator As System.Windows.Forms.Button
    ''' <summary>
    ''' The indicator, system and heatmap grids are C1TrueDBGrid controls from the imported
    ''' C1.Win.C1TrueDBGrid namespace rather than standard WinForms grids.
    ''' </summary>
    Friend WithEvents tdbIndicators As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents tdbSystems As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents cmbField09 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbField08 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbField07 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbField05 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbField06 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbField04 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbField03 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbField02 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbField01 As System.Windows.Forms.ComboBox
    Friend WithEvents cmdEditSystem As System.Windows.Forms.Button
    Friend WithEvents lblColorScheme As System.Windows.Forms.Label
    Friend WithEvents cmbColorScheme As System.Windows.Forms.ComboBox
    ''' <summary>
    ''' TextBox values are strings, so any numeric use of the target, projection and multiplier
    ''' boxes requires parsing that has to cope with empty or non-numeric text.
    ''' </summary>
    Friend WithEvents txtTarget3 As System.Windows.Forms.TextBox
    Friend WithEvents txtTarget2 As System.Windows.Forms.TextBox
    Friend WithEvents txtTarget1 As System.Windows.Forms.TextBox
    Friend WithEvents lblPercent3 As System.Windows.Forms.Label
    Friend WithEvents lblPercent2 As System.Windows.Forms.Label
    Friend WithEvents lblPercent1 As System.Windows.Forms.Label
    Friend WithEvents fraDisplaySettings As System.Windows.Forms.GroupBox
    Friend WithEvents lblVertical As System.Windows.Forms.Label
    Friend WithEvents lblHorizontal As System.Windows.Forms.Label
    Friend WithEvents txtVerticalProjection As System.Windows.Forms.TextBox
    Friend WithEvents txtHorizontalProjection As System.Windows.Forms.TextBox
    Friend WithEvents cmdColorTitleText As System.Windows.Forms.Button
    Friend WithEvents lblColorTitleText As System.Windows.Forms.Label
    Friend WithEvents lblTitleText As System.Windows.Forms.Label
    Friend WithEvents fraDynamicTarget As System.Windows.Forms.GroupBox
    Friend WithEvents optDTNone As System.Windows.Forms.RadioButton
    Friend WithEvents optDTAuto As System.Windows.Forms.RadioButton
    Friend WithEvents optDTShort As System.Windows.Forms.RadioButton
    Friend WithEvents optDTLong As System.Windows.Forms.RadioButton
    Friend WithEvents tabTradeScopes As System.Windows.Forms.TabPage
    Friend WithEvents lblctlTradeScopeSettings As System.Windows.Forms.Label
    Friend WithEvents tabHeatmaps As System.Windows.Forms.TabPage
    Friend WithEvents cmdDuplicateHeatmap As System.Windows.Forms.Button
    Friend WithEvents cmdAllHeatmapsOff As System.Windows.Forms.Button
    Friend WithEvents cmdEditHeatmap As System.Windows.Forms.Button
    Friend WithEvents tdbHeatmaps As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents chkMarkEarnings As System.Windows.Forms.CheckBox
    Friend WithEvents cmdColorShortSignal As System.Windows.Forms.Button
    Friend WithEvents lblColorShortSignal As System.Windows.Forms.Label
    Friend WithEvents lblShortSignalColor As System.Windows.Forms.Label
    Friend WithEvents cmdColorLongSignal As System.Windows.Forms.Button
    Friend WithEvents lblColorLongSignal As System.Windows.Forms.Label
    Friend WithEvents lblLongSignalColor As System.Windows.Forms.Label
    Friend WithEvents lblSignalSizeMultiplier As System.Windows.Forms.Label
    ''' <summary>
    ''' Friend access lets any code in the same assembly reach these controls directly, not just
    ''' this form.
    ''' </summary>
    Friend WithEvents txtSignalSizeMultiplier As System.Windows.Forms.TextBox

End Class
