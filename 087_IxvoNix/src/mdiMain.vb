' Holds only fields and constants for the main form class: the designer-held menu items, toolbars,
' labels, dialogs, image list, panel and timer, plus private constants and state flags that the
' class's methods share. It adds state but no behaviour of its own. The class is exposed to COM
' through ComClass, derives from frmDirectX and implements four interfaces, so every member
' declared here is part of that one form object.
#Region " Namespaces "
Imports ZenveLor
#End Region

<ComClass("B204317B-B0EC-481B-812E-3C9185D6AC8E", "159B61E7-AAF3-4652-8F40-A2C7C2C9EC82", "8F87C5C8-36A0-47D5-B496-C4D24F2D19B6")> _
Partial Public Class mdiMain
    Inherits frmDirectX
    Implements INSMouseForm
    Implements IVTMDIMainUI
    Implements IVTEXE
    Implements IWindowInfo

#Region " Designer Components "

    ''' <summary>
    ''' Private and declared without WithEvents, so no Handles-bound method can react to it; like
    ''' every reference field here it stays Nothing until something assigns it.
    ''' </summary>
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' Public, unlike the other controls here, so code outside the class can reach the tooltip and
    ''' the two file dialogs directly.
    ''' </summary>
    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public CommonDialog1Open As System.Windows.Forms.OpenFileDialog
    Public CommonDialog1Save As System.Windows.Forms.SaveFileDialog
    ''' <summary>
    ''' Each Friend WithEvents field rebinds its Handles-clause handlers automatically whenever a
    ''' new object is assigned, and assigning Nothing detaches them, so replacing a control through
    ''' its field keeps its events wired.
    ''' </summary>
    Friend WithEvents mnuViewTradeThrottle As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewPrivoTra As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewAllSessions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuToolsMoneyZone As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuToolsTradeScope As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWindow As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWindowHideShowCharts As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWindowCloseAllCharts As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWindowTileHorizontal As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWindowTileVerticle As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpGXTraderQuickStart As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripButtonDynamicProfitNone As System.Windows.Forms.ToolStripButton
    Friend WithEvents MainPanel As System.Windows.Forms.Panel
    Friend WithEvents ToolStripContainer As System.Windows.Forms.ToolStripContainer
    Friend WithEvents ToolStripChartOptionsLabel As System.Windows.Forms.ToolStripLabel
    Friend WithEvents ToolBarTradeView As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripTradeViewLabel As System.Windows.Forms.ToolStripLabel
    Friend WithEvents ToolStripButtonTradeViewEnabled As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonTradeViewShowUI As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripToolStripChartOptions As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripMenuItemResetToolbars As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripButtonSwitchPrivoTra As System.Windows.Forms.ToolStripButton
    Friend WithEvents TradeViewToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewTradeView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents imgListToolbars As System.Windows.Forms.ImageList
    Friend WithEvents ToolStripButtonTradeViewStatus As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripPrivoTraLabel As System.Windows.Forms.ToolStripLabel
    Friend WithEvents ToolStripAllSessionsLabel As System.Windows.Forms.ToolStripLabel
    ''' <summary>
    ''' A Windows Forms timer raises Tick on the thread that owns the form, so its handlers can
    ''' touch these controls without marshalling.
    ''' </summary>
    Friend WithEvents tmrUpdateTradeViewConnectionStatus As System.Windows.Forms.Timer
    Friend WithEvents ToolBarTradeThrottle As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripTradeThrottleLabel As System.Windows.Forms.ToolStripLabel
    Friend WithEvents ToolStripButtonTradeThrottle As System.Windows.Forms.ToolStripButton
    Friend WithEvents PrivoTraToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripDropDownSwitchPrivoTra As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents mnuViewTradeEqualizer As System.Windows.Forms.ToolStripMenuItem
#End Region
#Region " Attributes "

#Region " Constants "
    Private Const TOOLBAR_SETTINGS_KEY As String = "VelmeVik11_724879FE-98B1-48E2-907E-E713DD0FB495"

    ''' <summary>
    ''' Private constants are fixed at compile time and visible only inside this class, so changing
    ''' a section name or the count of 7 takes a rebuild.
    ''' </summary>
    Private Const INI_SECT_RECENTFILES As String = "RecentProfileList"
    Private Const INI_SECT_OPTIONS As String = "Options"
    Private Const MAXPCS As Integer = 7
#End Region
#Region " Enums "
#End Region
#Region " Variables "
    ''' <summary>
    ''' Both arrays start as Nothing rather than empty, so they must be allocated before any
    ''' indexing or Length check, or those calls throw.
    ''' </summary>
    Private moColumnLControls() As ToolStripMenuItem
    Private moColumnSControls() As ToolStripMenuItem
    ''' <summary>
    ''' Each Boolean flag starts False and keeps that value until code in the class sets it.
    ''' </summary>
    Private mbQuickStartOneTime As Boolean

    Private mbDalveDexEdition As Boolean
    Private mbOptionFinderEnabled As Boolean
    Private mbFulcrumEnabled As Boolean
    Private mbTradeThrotleEnabled As Boolean
    Private mbPrivoTraEnabled As Boolean
    Private mbDynamicProfitEnabled As Boolean

#End Region
#Region " Windows Form Designer generated variables "

#End Region

#End Region

End Class
