' Declares the form's right-click menus as public WithEvents fields: six ContextMenuStrip fields,
' each followed by the items and separators it holds. The fields only hold references, so each is
' Nothing until code assigns it, and a Handles-bound handler on a field does nothing while that
' field is Nothing. Because the fields are Public, code outside the form can read any menu or item
' directly. The class is partial, so these fields belong to the same frmDirectX type as its other
' declarations.
Imports System.ComponentModel
Imports System.Security.Permissions
Imports System.Runtime.InteropServices.ComTypes

Imports ZenveLor
Imports CyraLia
Imports VelnoMex
Imports VTProcess110
Imports Microsoft.VisualBasic.CallType
Imports Microsoft.VisualBasic.Interaction
Imports Microsoft.VisualBasic.Information


Partial Public Class frmDirectX
    Inherits ZenveLor.frmBase
    Implements ZenveLor.IVTMDIMainUIPopup


#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' WithEvents means any Handles clause on these fields follows the field. Assigning a new item
    ''' unhooks the handlers from the old item and hooks them to the new one. Setting a field to
    ''' Nothing leaves its menu item with no handlers.
    ''' </summary>
    Public WithEvents mnuPopupPlayback As System.Windows.Forms.ContextMenuStrip
    ''' <summary>
    ''' Items here share the strip's name as a prefix, but the prefix does not make them children of
    ''' the strip; only adding an item to the strip does that.
    ''' </summary>
    Public WithEvents mnuPopupPlaybackPlay As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuPopupPlaybackPause As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuPopupPlaybackStop As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' A ToolStripSeparator draws a dividing line between neighbouring items and is not meant to be
    ''' chosen as a command.
    ''' </summary>
    Public WithEvents mnuPopupPlaybackSeparator As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuPopupPlaybackProperties As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuPopupPlaybackBookmarks As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' A second separator gives this menu two dividers, so the items fall into up to three groups
    ''' depending on where each is added.
    ''' </summary>
    Public WithEvents mnuPopupPlaybackSeparator2 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuPopupPlaybackLabmode As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Each ContextMenuStrip field is followed by the items it holds, but declaration order does
    ''' not place them. Menu order comes from where the items are added to the strip.
    ''' </summary>
    Public WithEvents mnuPopupLeadingIndicator As System.Windows.Forms.ContextMenuStrip
    Public WithEvents mnuPopupLeadingIndicatorEnable As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuPopupLeadingIndicatorSilence As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Two separators in this menu are numbered 1 and 2, unlike the playback menu's first
    ''' separator, which has no number.
    ''' </summary>
    Public WithEvents mnuPopupLeadingIndicatorSeparator1 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuPopupLeadingIndicatorProperties As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuPopupLeadingIndicatorSeparator2 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuPopupLeadingIndicatorNewClock As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuPopupLeadingIndicatorAddClocks As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuPopupLeadingIndicatorAddClock0 As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuPopupLeadingIndicatorRemoveClock As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuPopupLeadingIndicatorEnableGeometryServer As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuPopupLeadingIndicatorDisableGeometryServer As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' This strip and its single item form the smallest menu declared here.
    ''' </summary>
    Public WithEvents mnuPopupTransformMultiplier As System.Windows.Forms.ContextMenuStrip
    ''' <summary>
    ''' Unlike the other items, this name does not start with its strip's full name, so searching
    ''' for mnuPopupTransformMultiplier will not find it.
    ''' </summary>
    Public WithEvents mnuPopupEditTransformMultiplier As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' The positions menu declares no separator, so its three items sit in one block.
    ''' </summary>
    Public WithEvents mnuPopupPositions As System.Windows.Forms.ContextMenuStrip
    Public WithEvents mnuPopupPositionsClosePosition As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuPopupPositionsProperties As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuPopupPositionsCreateChartBook As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuPopupChartBook As System.Windows.Forms.ContextMenuStrip
    Public WithEvents mnuPopupChartBookNewPage As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuPopupChartBookAdd As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuPopupChartBookCopyLayout As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuPopupChartBookRename As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuPopupChartBookPrint As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuPopupChartBookSeparator As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuPopupChartBookDelete As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' The separator here lets the single delete sit apart from the delete-all item.
    ''' </summary>
    Public WithEvents mnuPopupAlerts As System.Windows.Forms.ContextMenuStrip
    Public WithEvents mnuPopupAlertsDelete As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuPopupAlertsSeparator As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuPopupAlertsDeleteAll As System.Windows.Forms.ToolStripMenuItem
#End Region

End Class
