' Declares part of the partial class mdiMain: Public WithEvents fields for the View, Tools and
' Help menu items and their separators. No code here creates or assigns these fields, so each one
' holds Nothing until an item is assigned to it. Any handler bound with Handles to one of these
' fields fires only after that assignment. Because the fields are Public, code outside the class
' can read them or replace them.
Partial Public Class mdiMain
    Inherits frmDirectX


#Region "Control Declares"

    ''' <summary>
    ''' WithEvents means every Handles clause on these items is wired through the field, so
    ''' assigning a new item to a field moves its handlers to that new item and detaches them from
    ''' the old one.
    ''' </summary>
    Public WithEvents mnuViewQuickTrade As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuViewPositions As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuViewFulcrumManager As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuViewSeparator As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuViewPlaybackFeature As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuViewPatternsFeature As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' As a ToolStripMenuItem, mnuTools shows the items declared below it only once they are added
    ''' to its DropDownItems. Declaring these fields does not build the menu tree.
    ''' </summary>
    Public WithEvents mnuTools As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuToolsInitializeDatafeed As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuToolsDisconnect As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' A ToolStripSeparator draws a divider between the items next to it and is not a command. It
    ''' groups those items visually.
    ''' </summary>
    Public WithEvents mnuToolsSeparator1 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuToolsEnableGeometryServer As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuToolsDisableGeometryServer As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuToolsSeparator2 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuEditBackupGroupsLocation As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuEditRestoreGroupsLocation As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuToolsSeparator21 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuEditResetGroupsLocation As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuViewReset As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuToolsSeparator3 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuViewCheckSpeed As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuToolsImportPriorSettings As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuToolsOptions As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Like mnuTools, mnuHelp is an ordinary ToolStripMenuItem. The Help entries below belong to it
    ''' only when they are added to its DropDownItems.
    ''' </summary>
    Public WithEvents mnuHelp As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuHelpTutorials As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuHelpContents As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuHelpIndicatorsSystems As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuHelpManuals As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuHelpManual0 As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuHelpDalrizaOnTheWeb As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuHelpVelmeVikHome As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuHelpTechnicalSupport As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuHelpForum As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuHelpDalrizaClub As System.Windows.Forms.ToolStripMenuItem

#End Region

End Class
