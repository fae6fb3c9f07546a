Partial Class mdiMain
    Inherits IxvoNix.frmDirectX

    Friend WithEvents ToolStripMenuItemDrawFibonacciExtensions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripDropDownButtonDrawEnhancedTwo As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents ToolStripMenuItemDrawGannFan As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemDrawRaffRegression As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemDrawTironeLevels As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemDrawArc As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemDrawArrow As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemDrawElipse As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemDrawParallelLines As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemDrawRectangle As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemDrawVLine As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolBarDynamicProfit As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripDynamicProfitLabel As System.Windows.Forms.ToolStripLabel
    Friend WithEvents ToolStripButtonDynamicProfitLongTarget As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonDynamicProfitShortTarget As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonDynamicProfitAutoTarget As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolBarFulcrum As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripFulcrumLabel As System.Windows.Forms.ToolStripLabel
    Friend WithEvents ToolStripButtonDrawFulcrum As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripFulcrumDisplayList As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolBarOptionFinder As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripOptionFinderLabel As System.Windows.Forms.ToolStripLabel
    Friend WithEvents ToolStripButtonOptionFinderProfitTarget As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonOptionFinderInsideRange As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonDoubleRanges As System.Windows.Forms.ToolStripButton
    Friend WithEvents ShowAllToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HideAllToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ChartOptionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AllSessionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DrawingsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OptionFinderToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FulcrumToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TradeThrotleToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DynamicProfitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripDropDownButtonAlerts As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents ToolStripMenuItemDrawTrendlineAlert As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemDrawSupResAlert As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemDrawEightsAlert As System.Windows.Forms.ToolStripMenuItem
End Class
