Partial Class ctlNNSettings
    Inherits ZenveLor.ctlBase

    Friend WithEvents optBoth As System.Windows.Forms.RadioButton
    Friend WithEvents optShorts As System.Windows.Forms.RadioButton
    Friend WithEvents optLongs As System.Windows.Forms.RadioButton
    Friend WithEvents fraData As System.Windows.Forms.GroupBox
    Public WithEvents lblRescale As System.Windows.Forms.Label
    Public WithEvents txtSamplesOutOfRange As System.Windows.Forms.TextBox
    Friend WithEvents fraConvergenceSettings As System.Windows.Forms.GroupBox
    Public WithEvents lblIterations As System.Windows.Forms.Label
    Public WithEvents txtIterations As System.Windows.Forms.TextBox
    Friend WithEvents optMedium As System.Windows.Forms.RadioButton
    Friend WithEvents optLow As System.Windows.Forms.RadioButton
    Friend WithEvents optHigh As System.Windows.Forms.RadioButton
    Friend WithEvents fraTrainNets As System.Windows.Forms.GroupBox
    Friend WithEvents panCluster As System.Windows.Forms.Panel
    Friend WithEvents optCluster As System.Windows.Forms.RadioButton
    Public WithEvents txtNumIndividuals As System.Windows.Forms.TextBox
    Friend WithEvents optIndividual As System.Windows.Forms.RadioButton
    Friend WithEvents panGlobal As System.Windows.Forms.Panel
    Friend WithEvents optAllSymbols As System.Windows.Forms.RadioButton
    Friend WithEvents optOneSymbol As System.Windows.Forms.RadioButton
    Friend WithEvents panDynamic As System.Windows.Forms.Panel
    Friend WithEvents optDynamic As System.Windows.Forms.RadioButton
    Friend WithEvents lstDynamicStep As System.Windows.Forms.ComboBox
    Friend WithEvents optStatic As System.Windows.Forms.RadioButton
    Public WithEvents fraNNSettings As System.Windows.Forms.GroupBox
    Public WithEvents txtLearningRate As System.Windows.Forms.TextBox
    Public WithEvents lstTransferFunction As System.Windows.Forms.ComboBox
    Public WithEvents lblTransferFunction As System.Windows.Forms.Label
    Public WithEvents lblInputs As System.Windows.Forms.Label
    Public WithEvents txtInputs As System.Windows.Forms.TextBox
    Public WithEvents lblShowSettings As System.Windows.Forms.Label
    Friend WithEvents lstShowSettings As System.Windows.Forms.ComboBox
    Public WithEvents txtHiddenNeuronsEL As System.Windows.Forms.TextBox
    Public WithEvents lstExtraLayer As System.Windows.Forms.ComboBox
    Public WithEvents txtHiddenNeurons As System.Windows.Forms.TextBox
    Public WithEvents lblHiddenNeuronsEL As System.Windows.Forms.Label
    Public WithEvents lblExtraLayer As System.Windows.Forms.Label
    Public WithEvents lblHiddenNeurons As System.Windows.Forms.Label
    Public WithEvents txtMaxSamples As System.Windows.Forms.TextBox
    Public WithEvents lblMaxSamples As System.Windows.Forms.Label
    Friend WithEvents chkAutomatic As System.Windows.Forms.CheckBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip

End Class
