' Declares, on the main MDI form (which inherits frmDirectX), the public menu item fields for the
' Help menu and for a Test menu of test runs, locale switches, feature tests and error-handling
' cases. Every field is WithEvents, so any method whose Handles clause names one of them is bound
' to that item's events whenever the field is assigned. Each field holds Nothing until it is
' assigned.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ZenveLor
Imports CyraLia
Imports VTProcess110
Imports VelnoMex

Partial Public Class mdiMain
    Inherits frmDirectX

#Region "Instance Windows"
#Region "Menu Constructs"
    ''' <summary>
    ''' The separator fields only group items visually and raise no Click of their own.
    ''' </summary>
    Public WithEvents mnuHelpSeparator2 As ToolStripSeparator
    Public WithEvents mnuHelpRegistration As ToolStripMenuItem
    Public WithEvents mnuHelpSeparator1 As ToolStripSeparator
    Public WithEvents mnuHelpAbout As ToolStripMenuItem

    ''' <summary>
    ''' Assigning a new item to a WithEvents field detaches Handles-bound handlers from the old item
    ''' and attaches them to the new one.
    ''' </summary>
    Public WithEvents mnuTest As ToolStripMenuItem
    Public WithEvents mnuTestAllShortRun As ToolStripMenuItem
    Public WithEvents mnuTestAllFullRun As ToolStripMenuItem
    Public WithEvents mnuTestLocaleSetToInternational As ToolStripMenuItem
    Public WithEvents mnuTestLocaleResetToEnglish As ToolStripMenuItem
    Public WithEvents mnuTestSeparator As ToolStripSeparator
    Public WithEvents mnuTestAlerts As ToolStripMenuItem
    Public WithEvents mnuTestChartBook As ToolStripMenuItem
    Public WithEvents mnuTestCharting As ToolStripMenuItem
    Public WithEvents mnuTestDataFeeds As ToolStripMenuItem
    Public WithEvents mnuTestEditList As ToolStripMenuItem

    ''' <summary>
    ''' Error-handling entries come in Solved and Unsolved pairs, one pair per area.
    ''' </summary>
    Public WithEvents mnuTestErrorHandling As ToolStripMenuItem
    Public WithEvents mnuTestErrorHandlingSolved As ToolStripMenuItem
    Public WithEvents mnuTestErrorHandlingUnsolved As ToolStripMenuItem

    ''' <summary>
    ''' Some names use UnSolved and others Unsolved; VB identifiers ignore case, so a Handles clause
    ''' can refer to either spelling.
    ''' </summary>
    Public WithEvents mnuTestErrorHandlingExchangeMgrSolved As ToolStripMenuItem
    Public WithEvents mnuTestErrorHandlingExchangeMgrUnSolved As ToolStripMenuItem

    Public WithEvents mnuTestErrorHandlingLoadSaveSolved As ToolStripMenuItem
    Public WithEvents mnuTestErrorHandlingLoadSaveUnsolved As ToolStripMenuItem

    Public WithEvents mnuTestErrorHandlingGraphsSolved As ToolStripMenuItem
    Public WithEvents mnuTestErrorHandlingGraphsUnsolved As ToolStripMenuItem

    Public WithEvents mnuTestErrorHandlingIndicatorSolved As ToolStripMenuItem
    Public WithEvents mnuTestErrorHandlingIndicatorUnsolved As ToolStripMenuItem

    Public WithEvents mnuTestErrorHandlingMeasureSolved As ToolStripMenuItem
    Public WithEvents mnuTestErrorHandlingMeasureUnsolved As ToolStripMenuItem

    Public WithEvents mnuTestErrorHandlingControlsSolved As ToolStripMenuItem
    Public WithEvents mnuTestErrorHandlingControlsUnsolved As ToolStripMenuItem

    Public WithEvents mnuTestErrorHandlingReportingEngineSolved As ToolStripMenuItem
    Public WithEvents mnuTestErrorHandlingReportingEngineUnSolved As ToolStripMenuItem

    Public WithEvents mnuTestExchangeInfo As ToolStripMenuItem
    Public WithEvents mnuTestFileMenus As ToolStripMenuItem
    Public WithEvents mnuTestGraphicalObjects As ToolStripMenuItem
    Public WithEvents mnuTestIndicators As ToolStripMenuItem
    Public WithEvents mnuTestLinks As ToolStripMenuItem
    Public WithEvents mnuTestMeasurements As ToolStripMenuItem
    ''' <summary>
    ''' The Measurements short and full runs mirror the AllShortRun and AllFullRun pair above.
    ''' </summary>
    Public WithEvents mnuTestMeasurementsAllShortRun As ToolStripMenuItem
    Public WithEvents mnuTestMeasurementsAllFullRun As ToolStripMenuItem
#End Region

#End Region

End Class
