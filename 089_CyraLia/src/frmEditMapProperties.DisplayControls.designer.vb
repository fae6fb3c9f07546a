Imports System.ComponentModel

Partial Class frmEditMapProperties
#Region " Windows Form Designer generated code "
    Inherits ZenveLor.frmBase
    Friend WithEvents fraTransformColors As System.Windows.Forms.GroupBox
    Friend WithEvents cmdUpColor As System.Windows.Forms.Button
    Friend WithEvents lblUpColor As System.Windows.Forms.Label
    Friend WithEvents lblUp As System.Windows.Forms.Label
    Friend WithEvents fraColorSettings As System.Windows.Forms.GroupBox
    Friend WithEvents fraDisplayOptions As System.Windows.Forms.GroupBox
    Friend WithEvents fraSignalOptions As System.Windows.Forms.GroupBox
    Friend WithEvents hscRoofColorMultiplier As System.Windows.Forms.HScrollBar
    Friend WithEvents hscBodyColorMultiplier As System.Windows.Forms.HScrollBar
    Friend WithEvents lblRoofSaturation As System.Windows.Forms.Label
    Friend WithEvents lblBodySaturation As System.Windows.Forms.Label
    Friend WithEvents cmdHighlightColor As System.Windows.Forms.Button
    Friend WithEvents lblHighLightColor As System.Windows.Forms.Label
    Friend WithEvents lblHighlight As System.Windows.Forms.Label
    Friend WithEvents cmdDownColor As System.Windows.Forms.Button
    Friend WithEvents lblDownColor As System.Windows.Forms.Label
    Friend WithEvents lblMedian As System.Windows.Forms.Label
    Friend WithEvents cmdMedianColor As System.Windows.Forms.Button
    Friend WithEvents lblMedianColor As System.Windows.Forms.Label
    Friend WithEvents lblDown As System.Windows.Forms.Label
    Friend WithEvents cmdFloorColor As System.Windows.Forms.Button
    Friend WithEvents lblFloorColor As System.Windows.Forms.Label
    Friend WithEvents hscAmbientLight As System.Windows.Forms.HScrollBar
    Friend WithEvents hscGroupOpaqueness As System.Windows.Forms.HScrollBar
    Friend WithEvents hscFloorOpaqueness As System.Windows.Forms.HScrollBar
    Friend WithEvents hscControlOpaqueness As System.Windows.Forms.HScrollBar
    Friend WithEvents lblText As System.Windows.Forms.Label
    Friend WithEvents lblFloor As System.Windows.Forms.Label
    Friend WithEvents lblAmbientLight As System.Windows.Forms.Label
    Friend WithEvents lblGroupOpaqueness As System.Windows.Forms.Label
    Friend WithEvents lblFloorOpaqueness As System.Windows.Forms.Label
    Friend WithEvents cmdTextColor As System.Windows.Forms.Button
    Friend WithEvents lblTextColor As System.Windows.Forms.Label
    Friend WithEvents lblControlOpaqueness As System.Windows.Forms.Label
    Friend WithEvents chkShowGrid As System.Windows.Forms.CheckBox
    Friend WithEvents chkDisplayTooltips As System.Windows.Forms.CheckBox
    Friend WithEvents chkAutoSortPlateCylinders As System.Windows.Forms.CheckBox
    Friend WithEvents chkDisplaySymbolInfo As System.Windows.Forms.CheckBox
    Friend WithEvents chkGroupNames As System.Windows.Forms.CheckBox
    Friend WithEvents txtNumBlinkSeconds As System.Windows.Forms.TextBox
    Friend WithEvents lblNumBlinkSeconds As System.Windows.Forms.Label
    Friend WithEvents chkDisplayExitSignals As System.Windows.Forms.CheckBox
    Friend WithEvents chkDisplayInTradeSignals As System.Windows.Forms.CheckBox
    Friend WithEvents chkDisplayReinforcedSignals As System.Windows.Forms.CheckBox
    Friend WithEvents chkDisplayNewSignals As System.Windows.Forms.CheckBox
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdReset As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents ColorDialog1 As System.Windows.Forms.ColorDialog
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmdControlColor As System.Windows.Forms.Button
#End Region
    
End Class
