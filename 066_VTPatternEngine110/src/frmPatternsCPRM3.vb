' Part of a form class that lists chart patterns in a grid, with radio-button groups for pattern
' and tag visibility, check boxes for pivots, a colour dialog and one menu item per pattern
' family. The constructor builds the designer controls first and then loads the window icon from
' the application folder, and Dispose releases the designer container. Data tables, their views
' and settings arrays hold the form's working state, and an enum value marks a change that is not
' one of the plottable-settings parameter rows.
Imports VTDataStoreAPI110
Imports ZenveLor
Imports CyvoVio
Imports VTStops110
Imports VelnoMex
Imports System.ComponentModel
Imports System.Collections.Generic
Imports VTPatternsFour110

Partial Friend Class frmPatternsCPRM3
    Inherits ZenveLor.frmBase

#Const cUseCustomPatterns = True
#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' InitializeComponent has to run before any control is used; the icon path is built from
    ''' AppPath, so a missing icon file makes the Icon constructor throw and the form is never
    ''' created.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer. 
        InitializeComponent()

        Me.Icon = New System.Drawing.Icon(modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")
    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Disposing is True only on an explicit Dispose call; from a finalizer, the managed
        ' components may already be gone, so they are not touched.
        If disposing Then
            ' Components stays Nothing when the designer added no components that need disposal.
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' The base class is always called, whichever path was taken, so its own resources are
        ' released.
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents cmdEditPattern As System.Windows.Forms.Button
    Friend WithEvents tdbPatterns As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    ''' <summary>
    ''' Tags and patterns each get four mutually exclusive choices: None, RightEdge, All and
    ''' MostRecent, grouped in fraTags and fraPatterns.
    ''' </summary>
    Friend WithEvents optTagVisibilityNone As System.Windows.Forms.RadioButton
    Friend WithEvents optTagVisibilityRightEdge As System.Windows.Forms.RadioButton
    Friend WithEvents optTagVisibilityAll As System.Windows.Forms.RadioButton
    Friend WithEvents optPatternVisibilityNone As System.Windows.Forms.RadioButton
    Friend WithEvents optPatternVisibilityRightEdge As System.Windows.Forms.RadioButton
    Friend WithEvents optPatternVisibilityAll As System.Windows.Forms.RadioButton
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents fraPatterns As System.Windows.Forms.GroupBox
    Friend WithEvents fraTags As System.Windows.Forms.GroupBox
    Friend WithEvents optPatternVisibilityMostRecent As System.Windows.Forms.RadioButton
    Friend WithEvents optTagVisibilityMostRecent As System.Windows.Forms.RadioButton
    Friend WithEvents cmdStrength As System.Windows.Forms.Button
    Friend WithEvents fraPivots As System.Windows.Forms.GroupBox
    Friend WithEvents chkPivotsST As System.Windows.Forms.CheckBox
    Friend WithEvents chkPivotsMT As System.Windows.Forms.CheckBox
    Friend WithEvents chkPivotsLT As System.Windows.Forms.CheckBox
    Friend WithEvents fraAssistantDisplay As System.Windows.Forms.GroupBox
    Friend WithEvents cmdChangeTextColor As System.Windows.Forms.Button
    Friend WithEvents dlgColor As System.Windows.Forms.ColorDialog
    ''' <summary>
    ''' Each pattern family gets one menu item, from cup-and-handle to volume.
    ''' </summary>
    Friend WithEvents mnuCupHandle As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFibonacci As System.Windows.Forms.MenuItem
    Friend WithEvents mnuGaps As System.Windows.Forms.MenuItem
    Friend WithEvents mnuHeadShoulders As System.Windows.Forms.MenuItem
    Friend WithEvents mnuRanges As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSaucers As System.Windows.Forms.MenuItem
    Friend WithEvents mnuScallops As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSupportResistance As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTopsBottoms As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTrendlines As System.Windows.Forms.MenuItem
    Friend WithEvents mnuVolume As System.Windows.Forms.MenuItem
    Friend WithEvents lblPatternType As System.Windows.Forms.Label
    Friend WithEvents chkDisplayForming As System.Windows.Forms.CheckBox

#End Region

#Region "Attributes"
    Private msSettingsPath As String

    ''' <summary>
    ''' Each of these tables has a matching DataView below, so the form can sort and filter without
    ''' changing the table.
    ''' </summary>
    Private mdtPatterns As DataTable
    Private mdtCustomPatterns As DataTable
    Private mdtSubPatterns As DataTable
    Private mdtStatistics As DataTable
    Private mdvStatistics As DataView
    Private mdsStatistics As DataSet
    Private mdvSubPatterns As DataView
    Private mdvPatterns As DataView
    Private mdvCustomPatterns As DataView
    Private matPatterns() As CPatternSettings
    Private matPatternsCopy() As CPatternSettings
    ''' <summary>
    ''' The list is keyed by string and kept in key order; adding a key that already exists throws.
    ''' </summary>
    Private mcolPatternStatResults As SortedList(Of String, CPatternResults.TypePatternStatResults())
    ''' <summary>
    ''' The field initializer runs right after MyBase.New, so this control already exists when
    ''' InitializeComponent and the event wiring run.
    ''' </summary>
    Private WithEvents ctlPlottableSettings1 As ctlPlottableSettings = New VelnoMex.ctlPlottableSettings
    Private maoDP() As IOTDP
    Private moIndicators As INSIndicatorLib
    Private mnLastCustomPattern As Integer
    Private moSignalWatch As IOTSignalWatch

    ''' <summary>
    ''' The change that sends the charts to be analysed again, beside a parameter row of
    ''' ctlPlottableSettings1 (0 and up): the enabled custom patterns.
    ''' </summary>
    Private Enum ePatternChartType
        ''' <summary>
        ''' -1 sits below every parameter row index, which starts at 0, so it can never be mistaken
        ''' for a row.
        ''' </summary>
        enuCustomPatterns = -1
    End Enum

#End Region

End Class
