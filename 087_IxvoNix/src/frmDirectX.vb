' Declares part of a COM-visible form class under fixed class, interface and event GUIDs, with a
' component container and popup menu items and separators held as WithEvents fields. Option
' Explicit On makes every variable in this file need a declaration.
Option Explicit On

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
<ComClass("B81E82D6-7CA4-4683-A49C-3B59C577C350", "2E2D4887-3B0D-4D8C-9F1F-2F5ECEFF2197", "A0CDE4E4-ABFC-4517-8D2E-9ED86F24AB36")>
Partial Public Class frmDirectX
    Inherits ZenveLor.frmBase
    Implements ZenveLor.IVTMDIMainUIPopup

    ''' <summary>
    ''' Holds components the form owns so they can be disposed of together; like any reference
    ''' field, it is Nothing until something assigns it.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

#Region " Popup Menus "

    ''' <summary>
    ''' Friend lets code in the same assembly reach each item. WithEvents means that assigning a new
    ''' item moves any Handles-bound handlers from the old item to the new one, and assigning
    ''' Nothing detaches them.
    ''' </summary>
    Friend WithEvents mnuPopupLeadingIndicatorEnableAll As ToolStripMenuItem
    Friend WithEvents mnuPopupLeadingIndicatorSilenceAll As ToolStripMenuItem
    ''' <summary>
    ''' Separators only divide groups of items in a menu; they carry no command of their own.
    ''' </summary>
    Friend WithEvents mnuPopupLeadingIndicatorSeparator3 As ToolStripSeparator
    Friend WithEvents mnuPopupFLPlot As ToolStripMenuItem
    Friend WithEvents mnuPopupFLPlotFloating As ToolStripMenuItem
    Friend WithEvents mnuPopupSeparator01 As ToolStripSeparator
    Friend WithEvents mnuPopupViewOptionChain As ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsVisualStats As ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsBelow As ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsAbove As ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSig As ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsPattern As ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsPatternName As ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsPosition As ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSetup As ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsLeadingComp As ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsLeadingInd As ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsTimeframes As ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsProfileStats As ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsStrategyName As ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsDatabaseStats As ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsIntradayStats As ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsLastPrice As ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsBody As ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsRoof As ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime1 As ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime2 As ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime3 As ToolStripMenuItem
    ''' <summary>
    ''' Every field here starts as Nothing, so each must be assigned before it is used.
    ''' </summary>
    Friend WithEvents mnuPopupFLCreateChartBook As ToolStripMenuItem
    Friend WithEvents mnuBuildETFGroupForSymbol As ToolStripMenuItem
    Friend WithEvents mnuBuildETFGroup As ToolStripMenuItem
    Friend WithEvents mnuPopupPositionsPlotFloatingChart As ToolStripMenuItem
    Friend WithEvents mnuPopupFLPlotAllFloating As ToolStripMenuItem
    Friend WithEvents mnuPopupPositionsPlotAllFloatingCharts As ToolStripMenuItem
    Friend WithEvents mnuPopupAlertsPlotFloatingChart As ToolStripMenuItem

#End Region

End Class
