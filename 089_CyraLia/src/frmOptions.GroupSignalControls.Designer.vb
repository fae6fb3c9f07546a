Partial Class frmOptions
	Inherits ZenveLor.frmBase
#Region "Windows Form Designer generated code "
	Friend WithEvents fraChartSpeed As System.Windows.Forms.GroupBox
    Friend WithEvents optChartSpeedFocusListSignalOnly As System.Windows.Forms.RadioButton
    Friend WithEvents optChartSpeedCacheAllSignals As System.Windows.Forms.RadioButton
    Friend WithEvents optChartSpeedVoteLineOnly As System.Windows.Forms.RadioButton
    Friend WithEvents optChartSpeedAnalyzeEntireChart As System.Windows.Forms.RadioButton
    Friend WithEvents tabToolbars As System.Windows.Forms.TabPage
    Friend WithEvents chkDrawingTBQuickClick As System.Windows.Forms.CheckBox
    Friend WithEvents chkAskRTConnect As System.Windows.Forms.CheckBox
    Friend WithEvents tabPlayback As System.Windows.Forms.TabPage
    Friend WithEvents chkPlaySort As System.Windows.Forms.CheckBox
    Friend WithEvents optPlaybackRightDate As System.Windows.Forms.RadioButton
    Friend WithEvents optPlaybackHistoryBar As System.Windows.Forms.RadioButton
    Friend WithEvents fraOptions As System.Windows.Forms.GroupBox
    Friend WithEvents chkUserInteractionOptimizations As System.Windows.Forms.CheckBox
    Friend WithEvents chkConfirmClose As System.Windows.Forms.CheckBox
    Friend WithEvents tabGroupSignal As System.Windows.Forms.TabPage
    Friend WithEvents fraMeas As System.Windows.Forms.GroupBox
    Friend WithEvents optMeasConsensus As System.Windows.Forms.RadioButton
    Friend WithEvents optMeasChart As System.Windows.Forms.RadioButton
    Friend WithEvents fraGroupSignal As System.Windows.Forms.GroupBox
    Friend WithEvents optConsensus As System.Windows.Forms.RadioButton
    Friend WithEvents optChart As System.Windows.Forms.RadioButton
    Friend WithEvents txtBars As System.Windows.Forms.TextBox
    Friend WithEvents lblBars As System.Windows.Forms.Label
    Friend WithEvents lblLookbackPeriod As System.Windows.Forms.Label
    Friend WithEvents fraVotingMethod As System.Windows.Forms.GroupBox
    Friend WithEvents optVoteMajority As System.Windows.Forms.RadioButton
    Friend WithEvents lblAtLeast As System.Windows.Forms.Label
    Friend WithEvents txtPercent As System.Windows.Forms.TextBox
    Friend WithEvents optVoteAtLeast As System.Windows.Forms.RadioButton
    Friend WithEvents optVoteAll As System.Windows.Forms.RadioButton
    Friend WithEvents fraPlayback As System.Windows.Forms.GroupBox
    Friend WithEvents fraSim As System.Windows.Forms.GroupBox
    Friend WithEvents chkFutureBars As System.Windows.Forms.CheckBox
    Friend WithEvents tabFocusList As System.Windows.Forms.TabPage
#End Region
End Class
