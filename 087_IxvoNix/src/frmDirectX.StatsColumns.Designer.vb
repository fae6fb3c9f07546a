Partial Class frmDirectX
    Inherits ZenveLor.frmBase

    Friend WithEvents mnuPopupColumnsSTime7Str As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsLTime1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsLTime2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsLTime3 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsLTime4 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsLTime5 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsLTime6 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsLTime7 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsIndicator As System.Windows.Forms.ToolStripMenuItem

    Friend WithEvents BTHRToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AdvToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BarsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BTNTToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BTNLToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BTNSToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BTAPRToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BTProfToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FTNTToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FTNLToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FTNSToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FTHRToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FTAPRToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FTProfToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CloseToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HighToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LowToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents VolumeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ATRToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExchangeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NameToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AskToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BidToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NetToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NetPctToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HighToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LowToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AskSizeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BidSizeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

End Class
