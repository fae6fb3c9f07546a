#If DEBUG Then
Option Explicit On
#Else
Option Explicit Off
#End If
Imports VelnoMex
Imports ZenveLor
Imports System.Windows.Forms

Partial Public Class ctlNNSettings
    Inherits ZenveLor.ctlBase

    ''' <summary>
    ''' Separate networks for the long and short sides, matching the choice of training longs,
    ''' shorts or both.
    ''' </summary>
    Private moLongNN As CNeuralNetwork
    Private moShortNN As CNeuralNetwork
    Private mbShowLong As Boolean
    Private mbEditable As Boolean
    Private mbResearch As Boolean
    Private mbInitialized As Boolean
    Private mdelAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter

    ''' <summary>
    ''' With WithEvents, Handles clauses bind to whatever instance the field holds. Assigning a new
    ''' control detaches the handlers from the old one and attaches them to the new one.
    ''' </summary>
    Friend WithEvents lblClusterNetworks As System.Windows.Forms.Label
    Friend WithEvents ToolTip2 As System.Windows.Forms.ToolTip
    Friend WithEvents panSeparator2 As System.Windows.Forms.Panel
    Friend WithEvents panSeparator1 As System.Windows.Forms.Panel
    Friend WithEvents lblPriorTo As System.Windows.Forms.Label
    ''' <summary>
    ''' This field and the others declared Public can be reached from outside the assembly, unlike
    ''' the Friend ones. Narrowing their access can break callers elsewhere.
    ''' </summary>
    Public WithEvents txtWarmup As System.Windows.Forms.TextBox
    Public WithEvents lblWarmup As System.Windows.Forms.Label
    Friend WithEvents chkDicretize As System.Windows.Forms.CheckBox
    Public WithEvents lblBins As System.Windows.Forms.Label
    Public WithEvents txtBins As System.Windows.Forms.TextBox
    Friend WithEvents chkDataMining As System.Windows.Forms.CheckBox
    Friend WithEvents cmbRescaleMethod As System.Windows.Forms.ComboBox
    Public WithEvents lblRescaleMethod As System.Windows.Forms.Label
    Public WithEvents lblValidation As System.Windows.Forms.Label
    Public WithEvents txtGeneralization As System.Windows.Forms.TextBox
    Public WithEvents txtValidation As System.Windows.Forms.TextBox
    Friend WithEvents chkGeneralization As System.Windows.Forms.CheckBox
    Public WithEvents lblGeneralization As System.Windows.Forms.Label
    Public WithEvents Label1 As System.Windows.Forms.Label
    Public WithEvents txtMomentum As System.Windows.Forms.TextBox
    Public WithEvents lblMaxError As System.Windows.Forms.Label
    Public WithEvents txtMaxError As System.Windows.Forms.TextBox
    Public WithEvents lblOutlierStDev As System.Windows.Forms.Label
    Public WithEvents txtOutlierStDev As System.Windows.Forms.TextBox
    Friend WithEvents optConstant As System.Windows.Forms.RadioButton
    Friend WithEvents optAdaptive As System.Windows.Forms.RadioButton
    Friend WithEvents optClassic As System.Windows.Forms.RadioButton
    Friend WithEvents optCrossValidation As System.Windows.Forms.RadioButton
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    ''' <summary>
    ''' Flag for settings changed but not yet saved.
    ''' </summary>
    Private mbDirty As Boolean

#Region " Windows Form Designer generated code "

    'Component overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)

        ' Managed components are released only on an explicit Dispose. During finalization they
        ' may already have been finalized, so they are left alone.
        If disposing Then
            ' The designer's component container may not exist, so it is checked before being
            ' disposed.
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        ' The base Dispose runs whether or not disposing is True, so the base control always
        ' releases its own resources. It stays last so this class finishes its cleanup first.
        MyBase.Dispose(disposing)

    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Friend WithEvents fraDataPeriod As System.Windows.Forms.GroupBox
    Friend WithEvents lblBars As System.Windows.Forms.Label
    Public WithEvents txtLastDate As System.Windows.Forms.TextBox
    Public WithEvents txtBarsPriorTo As System.Windows.Forms.TextBox
    Friend WithEvents optCustomDate As System.Windows.Forms.RadioButton
    Friend WithEvents optBacktest As System.Windows.Forms.RadioButton
    Friend WithEvents fraTrainFor As System.Windows.Forms.GroupBox
    Friend WithEvents optBoth As System.Windows.Forms.RadioButton
    Friend WithEvents optShorts As System.Windows.Forms.RadioButton
    Friend WithEvents optLongs As System.Windows.Forms.RadioButton
    Friend WithEvents fraData As System.Windows.Forms.GroupBox
    Friend WithEvents lblRescale As System.Windows.Forms.Label
    Friend WithEvents txtSamplesOutOfRange As System.Windows.Forms.TextBox
    Friend WithEvents fraConvergenceSettings As System.Windows.Forms.GroupBox
    Friend WithEvents lblIterations As System.Windows.Forms.Label
    Friend WithEvents txtIterations As System.Windows.Forms.TextBox
    Friend WithEvents optMedium As System.Windows.Forms.RadioButton
    Friend WithEvents optLow As System.Windows.Forms.RadioButton
    Friend WithEvents optHigh As System.Windows.Forms.RadioButton
    Friend WithEvents fraTrainNets As System.Windows.Forms.GroupBox
    Friend WithEvents panCluster As System.Windows.Forms.Panel
    Friend WithEvents optCluster As System.Windows.Forms.RadioButton
    Friend WithEvents txtNumIndividuals As System.Windows.Forms.TextBox
    Friend WithEvents optIndividual As System.Windows.Forms.RadioButton
    Friend WithEvents panGlobal As System.Windows.Forms.Panel
    Friend WithEvents optAllSymbols As System.Windows.Forms.RadioButton
    Friend WithEvents optOneSymbol As System.Windows.Forms.RadioButton
    Friend WithEvents panDynamic As System.Windows.Forms.Panel
    Friend WithEvents optDynamic As System.Windows.Forms.RadioButton
    Friend WithEvents lstDynamicStep As System.Windows.Forms.ComboBox
    Friend WithEvents optStatic As System.Windows.Forms.RadioButton
    Friend WithEvents fraNNSettings As System.Windows.Forms.GroupBox
    Friend WithEvents txtLearningRate As System.Windows.Forms.TextBox
    Friend WithEvents lstTransferFunction As System.Windows.Forms.ComboBox
    Friend WithEvents lblTransferFunction As System.Windows.Forms.Label
    Friend WithEvents lblInputs As System.Windows.Forms.Label
    Friend WithEvents txtInputs As System.Windows.Forms.TextBox
    Friend WithEvents lblShowSettings As System.Windows.Forms.Label
    Friend WithEvents lstShowSettings As System.Windows.Forms.ComboBox
    Friend WithEvents txtHiddenNeuronsEL As System.Windows.Forms.TextBox
    Friend WithEvents lstExtraLayer As System.Windows.Forms.ComboBox
    Friend WithEvents txtHiddenNeurons As System.Windows.Forms.TextBox
    Friend WithEvents lblHiddenNeuronsEL As System.Windows.Forms.Label
    Friend WithEvents lblExtraLayer As System.Windows.Forms.Label
    Friend WithEvents lblHiddenNeurons As System.Windows.Forms.Label
    Friend WithEvents txtMaxSamples As System.Windows.Forms.TextBox
    Friend WithEvents lblMaxSamples As System.Windows.Forms.Label
    Friend WithEvents chkAutomatic As System.Windows.Forms.CheckBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
#End Region

    Private BLOCK As String

End Class
