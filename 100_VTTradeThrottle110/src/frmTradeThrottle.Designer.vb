Partial Class frmTradeThrottle
    Inherits VelnoMex.frmThrottleBase

    Friend WithEvents txtGroupSignals As System.Windows.Forms.TextBox
    Friend WithEvents lblChokeType As System.Windows.Forms.Label
    Friend WithEvents lblPercent3 As System.Windows.Forms.Label
    Friend WithEvents lblPercent4 As System.Windows.Forms.Label
    Friend WithEvents lblPercent5 As System.Windows.Forms.Label
    Friend WithEvents lblMaxChoke As System.Windows.Forms.Label
    Friend WithEvents lblMaxMargin As System.Windows.Forms.Label
    Friend WithEvents lblMinChoke As System.Windows.Forms.Label
    Friend WithEvents fraTradeThrottle As System.Windows.Forms.GroupBox
    Friend WithEvents cmdDown As System.Windows.Forms.Button
    Friend WithEvents cmdUp As System.Windows.Forms.Button
    Friend WithEvents ttMain As System.Windows.Forms.ToolTip
    Friend WithEvents cmdChoke As System.Windows.Forms.Button
    Friend WithEvents pnlPattern As System.Windows.Forms.Panel
    Friend WithEvents pnlReinforcing As System.Windows.Forms.Panel
    Friend WithEvents pnlInSignal As System.Windows.Forms.Panel
    Friend WithEvents pnlForming As System.Windows.Forms.Panel
    Friend WithEvents pnlNew As System.Windows.Forms.Panel
    Friend WithEvents fraRequire As System.Windows.Forms.GroupBox
    Friend WithEvents fraAllowSignal As System.Windows.Forms.GroupBox
    Friend WithEvents lblInSignal As System.Windows.Forms.Label
    Friend WithEvents lblPatterns As System.Windows.Forms.Label
    Friend WithEvents lblReinforcing As System.Windows.Forms.Label
    Friend WithEvents lblNew As System.Windows.Forms.Label
    Friend WithEvents lblForming As System.Windows.Forms.Label
    Friend WithEvents nudBPperTrade As System.Windows.Forms.NumericUpDown
    Friend WithEvents cmdUseAvailableBP As Button
    Friend WithEvents ctlMargin As ctlThrottle
    Friend WithEvents ctlChoke As ctlThrottle
    Friend WithEvents ctlDirection As ctlThrottle
    Friend WithEvents lblTradePlan As System.Windows.Forms.Label
    Friend WithEvents cmbTradeplan As System.Windows.Forms.ComboBox
    Friend WithEvents lblctlThrottleOrders As System.Windows.Forms.Label
    Friend WithEvents lblSettings As System.Windows.Forms.Label
    Friend WithEvents chkUsePriority As System.Windows.Forms.CheckBox
End Class
