' Windows Forms designer half of a user control derived from ZenveLor.ctlBase, with Option Strict
' Off permitting late binding and implicit narrowing in this file. It declares the
' designer-managed controls: labels, group boxes, combo boxes, a C1TrueDBGrid, radio buttons, a
' check box, a panel, a tool tip and a context menu. It also holds twenty ctlBlockLabel objects,
' voting-tree and time-frame state, drag and zoom layout values, and a public NumBlockChanged
' event. The constructor calls InitializeComponent, and Dispose releases the components container
' before handing off to the base class.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ctlStrategyFlowChart
	Inherits ZenveLor.ctlBase

    ''' <summary>
    ''' Container for designer-created components that Dispose releases; it stays Nothing when
    ''' nothing was added, which is why Dispose tests it first.
    ''' </summary>
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' Declared Friend WithEvents, so any Handles clauses on these controls stay bound when
    ''' InitializeComponent assigns the instances.
    ''' </summary>
    Friend WithEvents lblctlBlockNSP41 As System.Windows.Forms.Label
    Friend WithEvents lblctlBlockNSP35 As System.Windows.Forms.Label
    Friend WithEvents lblctlBlockFulcrum As System.Windows.Forms.Label
    Friend WithEvents lblctlBlockConsensus As System.Windows.Forms.Label
    Friend WithEvents lblctlBlockNSP33 As System.Windows.Forms.Label
    Friend WithEvents lblctlBlockNSP31 As System.Windows.Forms.Label
    Friend WithEvents lblctlBlockTradePlans As System.Windows.Forms.Label
    Friend WithEvents lblctlBlockARM2R3 As System.Windows.Forms.Label
    Friend WithEvents lblctlBlockFilters As System.Windows.Forms.Label
    Friend WithEvents lblctlBlockARM2R2 As System.Windows.Forms.Label
    Friend WithEvents lblctlBlockScoring As System.Windows.Forms.Label
    Friend WithEvents lblctlBlockVoting As System.Windows.Forms.Label
    Friend WithEvents lblctlBlockOrders As System.Windows.Forms.Label
    Friend WithEvents lblctlBlockConfirmation As System.Windows.Forms.Label
    Friend WithEvents lblctlBlockGASignals As System.Windows.Forms.Label
    Friend WithEvents lblctlBlockPerformance As System.Windows.Forms.Label
    Friend WithEvents lblctlBlockSystemTesting As System.Windows.Forms.Label
    Friend WithEvents lblAdvisorVoting As System.Windows.Forms.Label
    Friend WithEvents fraSetup As System.Windows.Forms.GroupBox
    Friend WithEvents cmbSetup As System.Windows.Forms.ComboBox
    Friend WithEvents fraTimeFrames As System.Windows.Forms.GroupBox
    Friend WithEvents tdbTimeframes As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents optTimeFrameCustom As System.Windows.Forms.RadioButton
    Friend WithEvents optTimeframeAll As System.Windows.Forms.RadioButton
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents ContextMenuSDK As System.Windows.Forms.ContextMenu
    Friend WithEvents pnlBlocks As System.Windows.Forms.Panel
    Friend WithEvents chkDynamicOptimization As System.Windows.Forms.CheckBox
    Friend WithEvents fraChartTemplate As System.Windows.Forms.GroupBox
    Friend WithEvents cmbChartTemplate As System.Windows.Forms.ComboBox
    Friend WithEvents lblctlBlockSeasonality As System.Windows.Forms.Label
    Friend WithEvents lblctlBlockRTTrading As System.Windows.Forms.Label
    Friend WithEvents lblctlBlockTradeScope As System.Windows.Forms.Label

    ''' <summary>
    ''' Subscribers attach with AddHandler or Handles, and the arguments follow the
    ''' NumBlockChangedEventHandler delegate's signature.
    ''' </summary>
    Public Event NumBlockChanged As NumBlockChangedEventHandler

    ''' <summary>
    ''' Field initializers run after the base constructor and before the body of New, so these
    ''' twenty ctlBlockLabel objects exist before InitializeComponent runs; because they are
    ''' WithEvents, assigning a new object to one moves its Handles-bound handlers to that object.
    ''' </summary>
    Private WithEvents ctlBlockSystemTesting As New ctlBlockLabel
    Private WithEvents ctlBlockARM2R2 As New ctlBlockLabel
    Private WithEvents ctlBlockARM2R3 As New ctlBlockLabel
    Private WithEvents ctlBlockConfirmation As New ctlBlockLabel
    Private WithEvents ctlBlockVoting As New ctlBlockLabel
    Private WithEvents ctlBlockFilters As New ctlBlockLabel
    Private WithEvents ctlBlockSeasonality As New ctlBlockLabel
    Private WithEvents ctlBlockGASignals As New ctlBlockLabel
    Private WithEvents ctlBlockPerformance As New ctlBlockLabel
    Private WithEvents ctlBlockOrders As New ctlBlockLabel
    Private WithEvents ctlBlockScoring As New ctlBlockLabel
    Private WithEvents ctlBlockTradePlans As New ctlBlockLabel
    Private WithEvents ctlBlockFulcrum As New ctlBlockLabel
    Private WithEvents ctlBlockNSP31 As New ctlBlockLabel
    Private WithEvents ctlBlockNSP33 As New ctlBlockLabel
    Private WithEvents ctlBlockNSP35 As New ctlBlockLabel
    Private WithEvents ctlBlockNSP41 As New ctlBlockLabel
    Private WithEvents ctlBlockConsensus As New ctlBlockLabel
    Private WithEvents ctlBlockRTTrading As New ctlBlockLabel
    Private WithEvents ctlBlockTradeScope As New ctlBlockLabel

    ''' <summary>
    ''' Both delegate fields start as Nothing, and invoking one before it is assigned throws
    ''' NullReferenceException.
    ''' </summary>
    Private mdelAddParam As ZenveLor.CStrategyBlockBase.DelegateAddStrategyFinderParameter
    Private mdelAddBlock As ZenveLor.CStrategyBlockBase.DelegateAddStrategyMakerBlock

    Private moTree As CVotingTree
    Private moTreeOriginal As CVotingTree
    ''' <summary>
    ''' The array is Nothing until it is assigned or ReDim'd, so UBound or indexing on it would
    ''' throw before then.
    ''' </summary>
    Private maoTrees() As CVotingTree
    ''' <summary>
    ''' SortedList keeps keys in sorted order and throws ArgumentException when Add is given a key
    ''' already present.
    ''' </summary>
    Private mcolStrategies As SortedList
    Private mcolAllTimeFrames As SortedList
    Private mcolEnabledTimeFrames As SortedList
    Private mbAllTimeFrames As Boolean
    Private mdtTimeFrames As DataTable
    Private mdSettingsDate As Date
    Private mbEditMode As Boolean
    Private moDP As ZenveLor.CNSDPBase
    Private moSymbol As ZenveLor.INSSymbol
    Private mnRec As Integer
    Private moSignals As ZenveLor.CVotingSignalsBase
    Private moResult As ZenveLor.CVotingResultBase
    Private mtAnalyzeSettings As ZenveLor.TypeAnalyzeSettings

    Private moDragCursor As Cursor
    Private moBlockOrigLocation As Point
    Private mbDrawRect As Boolean
    Private mbDragging As Boolean
    Private mbIgnoreMouseUp As Boolean
    ''' <summary>
    ''' This is the only Boolean field here that starts True; the others default to False.
    ''' </summary>
    Private mbPaintFlowChart As Boolean = True
    ''' <summary>
    ''' Width and height, line spacing (15, 10) and vertical offset (34) start from their ORIG
    ''' constants, but spacing (25) and arrow size (4) use literals equal to ORIG_SPACING_X/Y and
    ''' ORIG_ARROW_SIZE, so editing those constants alone won't change these starting values.
    ''' </summary>
    Private mnCurrentBlockWidth As Integer = ORIG_BLOCK_WIDTH
    Private mnCurrentBlockHeight As Integer = ORIG_BLOCK_HEIGHT
    Private mnArrowSize As Integer = 4
    Private mnSpacingX As Integer = 25
    Private mnSpacingY As Integer = 25
    Private mnLineSpacingX As Integer = ORIG_LINE_SPACING_X
    Private mnLineSpacingY As Integer = ORIG_LINE_SPACING_Y
    Private mnVerticalLineOffSet As Integer = ORIG_VERT_OFFSET
    ''' <summary>
    ''' Both zoom counters start at zero.
    ''' </summary>
    Private mnZoomInCount As Integer
    Private mnZoomOutCount As Integer
    Private mnX As Integer
    Private mnY As Integer
    Private mnOffsetX As Integer
    Private mnOffsetY As Integer
    ''' <summary>
    ''' The ! suffix makes 7.5 a Single literal.
    ''' </summary>
    Private mfFontSize As Single = 7.5!
    Private Const ORIG_BLOCK_WIDTH As Integer = 100
    Private Const ORIG_BLOCK_HEIGHT As Integer = 60
    Private Const ORIG_SPACING_X As Integer = 25
    Private Const ORIG_SPACING_Y As Integer = 25
    Private Const ORIG_LINE_SPACING_X As Integer = 15
    Private Const ORIG_LINE_SPACING_Y As Integer = 10
    Private Const ORIG_ARROW_SIZE As Integer = 4
    Private Const MIN_VERT_LEVELS As Integer = 2
    Private Const ORIG_VERT_OFFSET As Integer = 34
    Private Const MAX_ZOOM_INs As Integer = 5
    Private Const MAX_ZOOM_OUTS As Integer = 5
    ''' <summary>
    ''' ZOutFactor is about 1 / 1.1, so the two factors undo each other: 100 × 1.1 = 110, and 110 ×
    ''' 0.9090909 ≈ 100.
    ''' </summary>
    Private Const ZOutFactor As Single = 0.9090909!
    Private Const ZInFactor As Single = 1.1!
    Private Const REGWIDTH As Integer = 104
    Private Const SHORTWIDTH As Integer = 92
    Private Const DRAG_CURSOR_PATH As String = "VTVotingEngineResource110.drag.cur"
    Private Const LONG_SIGNAL_PATH As String = "VTVotingEngineResource110.long.gif"
    Private Const SHORT_SIGNAL_PATH As String = "VTVotingEngineResource110.short.gif"

    Private msProfileName As String = ""
    Private msStrategyName As String = ""
    Private msStrategyPath As String = ""
    Private msProfilePath As String = ""
    Private msResultsPath As String = ""
    Private msAddProgID As String = ""
    Private msBlockID As String = ""
    Private msLastParentBlockID As String = ""
    Private msLastChildBlockID As String = ""
    Private msStartParentBlockID As String = ""
    Private msStartChildBlockID As String = ""
    ''' <summary>
    ''' The label array, like the List(Of String) fields below, is Nothing until assigned.
    ''' </summary>
    Private maoLbl() As System.Windows.Forms.Label
    Private mbInitialized As Boolean
    Private moDisabledBlockTypes As List(Of String)
    Private mbAutoSelectChcked As Boolean
    Private mbStrategyEnabled As Boolean
    Private moTemplateCheckedBlockTypes As List(Of String)
    Private mbDynamicOptimization As Boolean

    ''' <summary>
    ''' Field initializers, including the ctlBlockLabel instances, have already run when this line
    ''' calls InitializeComponent.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes MyBase.Dispose run even if releasing the container throws.
        Try
            ' Managed components are released only when disposing is True, not on a finalizer path
            ' where disposing is False.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
