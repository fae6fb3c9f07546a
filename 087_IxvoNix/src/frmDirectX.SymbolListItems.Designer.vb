Partial Class frmDirectX
    Inherits ZenveLor.frmBase
    Implements ZenveLor.IVTMDIMainUIPopup

    Friend WithEvents PrevCloseToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsEditWidth As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnDaysToEarnings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnEarningsDate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnConsensusEstimate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnSTS As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupSeparator08 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuPopupCopySymbols As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupSeparator09 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuPopupPasteSymbolsThisGroup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupPasteSymbolsNewGroup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupPasteSymbolsAutoGroup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupSeparator06 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuPopupTradeBasket As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupCloseBasket As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupAddMarketScanGroup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAddCorrelatedGroup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupSeparator05 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuPopupAddSector As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupRenameSector As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupDeleteSector As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupAddOptionGroup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupSeparator03 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuPopupFLAddAlert As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupAddAlert As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuPopupAddCorrelatedGroup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuPopupAlertsEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnupopupAlertsDeleteAllFired As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAddMarketScansGroup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupStartGameMode As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStartGameModeStudent As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupPlaybackSeparator0 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuPopupTransformMultiplierSep4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuPopupTransformMultiplierEndGame As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsOmniVest As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OVSignalToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OVSharesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OVStrategyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupTransformMultiplierStartGameAsStudent As System.Windows.Forms.ToolStripMenuItem

End Class
