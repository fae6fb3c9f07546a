Partial Class frmChartOptions
    Inherits ZenveLor.frmBase

    Friend WithEvents cmdAllSystemsOff As System.Windows.Forms.Button
    Friend WithEvents cmdDuplicateIndicator As System.Windows.Forms.Button
    Friend WithEvents cmdDuplicateSystem As System.Windows.Forms.Button
    Friend WithEvents tdbPanes As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents cmdPaneEditRule As System.Windows.Forms.Button
    Friend WithEvents cmdPaneAddRule As System.Windows.Forms.Button
    Friend WithEvents cmdPaneDeleteRule As System.Windows.Forms.Button
    Friend WithEvents cmdPaneMoveUpRule As System.Windows.Forms.Button
    Friend WithEvents cmdPaneMoveDownRule As System.Windows.Forms.Button
    Friend WithEvents tabColorCharts As System.Windows.Forms.TabPage
    Friend WithEvents mnuColorCharts As System.Windows.Forms.ContextMenu
    Friend WithEvents muiAddColorChartRule As System.Windows.Forms.MenuItem
    Friend WithEvents muiEditColorChartRule As System.Windows.Forms.MenuItem
    Friend WithEvents muiDeleteColorChartRule As System.Windows.Forms.MenuItem
    Friend WithEvents muiColorChartRuleSeperator As System.Windows.Forms.MenuItem
    Friend WithEvents muiMoveUpColorChartRule As System.Windows.Forms.MenuItem
    Friend WithEvents muiMoveDownColorChartRule As System.Windows.Forms.MenuItem
    Friend WithEvents ctlLibrary As VelnoMex.ctlDropDownButton
    Friend WithEvents mnuLibrary As System.Windows.Forms.ContextMenu
    Friend WithEvents cmbTemplates As CyraLia.Controls.ComboBoxTree
    Friend WithEvents imglstTemplatesTree As System.Windows.Forms.ImageList
    Friend WithEvents chkMarkForwardTest As System.Windows.Forms.CheckBox
    Friend WithEvents lblDatePixelOffset As System.Windows.Forms.Label
    Friend WithEvents cmbDateScaleOffset As System.Windows.Forms.ComboBox
    Friend WithEvents lblChevronFont As System.Windows.Forms.Label
    Friend WithEvents lblChevronFontDisplay As System.Windows.Forms.Label
    Friend WithEvents cmdChevronFont As System.Windows.Forms.Button
    Friend WithEvents lblTPMarkersStrategies As System.Windows.Forms.Label
    Friend WithEvents lblColorTPMarkersStrategies As System.Windows.Forms.Label
    Friend WithEvents cmdColorTPMarkersStrategies As System.Windows.Forms.Button
    Friend WithEvents lblColorTPMarkersBrokerage As System.Windows.Forms.Label
    Friend WithEvents cmdColorTPMarkersBrokerage As System.Windows.Forms.Button
    Friend WithEvents lblTPMarkersBrokerage As System.Windows.Forms.Label
    Friend WithEvents chkPlotVotedSignals As System.Windows.Forms.CheckBox
    Friend WithEvents chkLogScale As System.Windows.Forms.CheckBox
End Class
