Partial Class frmDirectX
    Inherits ZenveLor.frmBase

    Friend WithEvents mnuPopupColumnsSTime4 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime5 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime6 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime7 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime1Sig As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime1PD As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime1Pat As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime1PName As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime1Str As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime2Sig As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime2PD As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime2Pat As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime2PName As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime2Str As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime3Sig As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime3PD As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime3Pat As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime3PName As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime3Str As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime4Sig As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime4PD As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime4Pat As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime4PName As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime4Str As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime5Sig As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime5PD As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime5Pat As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime5PName As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime5Str As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime6Sig As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime6PD As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime6Pat As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime6PName As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime6Str As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime7Sig As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime7PD As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime7Pat As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopupColumnsSTime7PName As System.Windows.Forms.ToolStripMenuItem
End Class
