Partial Class mdiMain
    Inherits frmDirectX

    Public WithEvents mnuTestMeasurementSeparator As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuTestMeasurementSpecific0 As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuTestPageUpDown As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuTestSizing As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuTestSmoke As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuTestFullTest As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuTestTBOs As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuTestTransforms As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuTestProfiles As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuTestUserInterface As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuTestUserInterfaceSpecificRandom As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuTestUserInterfaceRandom As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents miniToolStrip As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripTest As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolBarAllSessions As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripButtonAllSessions As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolBarChartOptions As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolBarPrivoTra As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripButtonPrivoTra As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolBarDrawings As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripButtonResetToPointer As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonSupportResistance As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripDropDownButtonTrendlines As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents ToolStripMenuItemDrawSegment As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemDrawRay As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemDrawLine As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripDropDownButtonDrawEights As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents ToolStripMenuItemDrawEights As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemDrawFibonacci As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripButtonDrawRewardRisk As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonDrawText As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripDropDownButtonDrawSignals As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents ToolStripMenuItemDrawLongSignal As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemDrawShortSignal As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemDrawReinforcingLongSignal As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemDrawReinforcedShortSignal As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents PlotFloatingChartToolStripMenuItem As Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewToolbars As Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripDropDownButtonDrawEnhancedOne As Windows.Forms.ToolStripDropDownButton
    Friend WithEvents ToolStripMenuItemDrawAndrewPitchfork As Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemDrawCycleLines As Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemDrawFibonacciArc As Windows.Forms.ToolStripMenuItem
End Class
