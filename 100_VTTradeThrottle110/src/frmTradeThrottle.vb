' Declares the designer-managed half of a throttle form built on frmThrottleBase. It holds the
' trackbar, checkbox, label, textbox and button fields that the designer wires up, the events the
' form can raise to its host, and a set of public flag and value fields that other code can read
' or set directly. Construction runs InitializeComponent before anything else touches the
' controls. Dispose releases the designer's component container before handing off to the base
' form.
Option Explicit On

Imports System.Timers
Imports ZenveLor
Imports ZenveLor.VTCBase
Imports ZenveLor.VTEnums
Imports VTTradePlanEngine110
Imports VelnoMex
Imports VelnoMex.clsUtility110
Imports VelnoMex.frmThrottleBase
Imports VelnoMex.ctlThrottleBase

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmTradeThrottle
    Inherits VelnoMex.frmThrottleBase

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses bind to these controls. Each one stays Nothing until
    ''' designer initialization assigns it, so code that touches them earlier fails.
    ''' </summary>
    Friend WithEvents trkTotalAllocation As System.Windows.Forms.TrackBar
    Friend WithEvents trkLSRatio As System.Windows.Forms.TrackBar
    Friend WithEvents lblTotalAllocation As System.Windows.Forms.Label
    Friend WithEvents lblPerTradeAllocation As System.Windows.Forms.Label
    Friend WithEvents chkAny As System.Windows.Forms.CheckBox
    Friend WithEvents txtTotalAllocation As System.Windows.Forms.TextBox
    Friend WithEvents chkFormingSignal As System.Windows.Forms.CheckBox
    Friend WithEvents chkNewSignal As System.Windows.Forms.CheckBox
    Friend WithEvents chkReinforcingSignal As System.Windows.Forms.CheckBox
    Friend WithEvents chkInSignal As System.Windows.Forms.CheckBox
    Friend WithEvents chkPattern As System.Windows.Forms.CheckBox
    Friend WithEvents chkRequireSignal As System.Windows.Forms.CheckBox
    Friend WithEvents chkRequirePattern As System.Windows.Forms.CheckBox
    Friend WithEvents lblZeroMargin As System.Windows.Forms.Label
    Friend WithEvents trkChoke As System.Windows.Forms.TrackBar
    Friend WithEvents lblBars As System.Windows.Forms.Label
    Friend WithEvents txtInBars As System.Windows.Forms.TextBox
    Friend WithEvents lblLSRatio As System.Windows.Forms.Label
    Friend WithEvents lblLSStatus As System.Windows.Forms.Label
    Friend WithEvents lbl10 As System.Windows.Forms.Label
    Friend WithEvents lbl11 As System.Windows.Forms.Label
    Friend WithEvents lbl12 As System.Windows.Forms.Label
    Friend WithEvents lbl13 As System.Windows.Forms.Label
    Friend WithEvents lbl01 As System.Windows.Forms.Label
    Friend WithEvents lbl31 As System.Windows.Forms.Label
    Friend WithEvents lbl21 As System.Windows.Forms.Label
    Friend WithEvents lblChoke As System.Windows.Forms.Label
    Friend WithEvents lblDirection As System.Windows.Forms.Label
    Friend WithEvents chkGroupConf As System.Windows.Forms.CheckBox
    Friend WithEvents lblExpLS As System.Windows.Forms.Label
    Friend WithEvents lblMargin As System.Windows.Forms.Label
    Friend WithEvents cmdUpdate As System.Windows.Forms.Button

#Region " Class Level Variables "

    ''' <summary>
    ''' Shadows hides the inherited base-form event of the same name, so handlers attached through a
    ''' frmThrottleBase reference bind to the base event, not to this one.
    ''' </summary>
    Shadows Event OnSubmitOrders As OnSubmitOrdersEventHandler
    Event OnTradeThrottle As OnTradeThrottleEventHandler
    Event OnUpdateTradeThrottlePotential As OnUpdateTradeThrottlePotentialEventHandler
    Event OnUpdateThrottleStatus As OnUpdateThrottleStatusEventHandler
    Event OnCloseThrottle As OnCloseThrottleEventHandler
    Event OnChokeThrottle As OnChokeThrottleEventHandler
    Event OnExitThrottle As OnExitThrottleEventHandler
    Event IsOptionTradePlan As IsOptionTradePlanEventHandler
    Event OnChartSymbol As OnChartSymbolEventHandler

    Private mbInitialized As Boolean
    Private msPriority As String
    Private msSelectedSignal As String
    Private mnBPPerTrade As Integer

    Private moDataManager As ZenveLor.IDataManager
    ''' <summary>
    ''' These public fields have no validation. Most settings are a Boolean switch beside a numeric
    ''' value of the same stem, for example mbUpdateSeconds with mnUpdateSeconds, but
    ''' mbMaxBidAskPercent has no such partner here.
    ''' </summary>
    Public mbThrottleUpdateUI As Boolean
    Public mbUpdateSeconds As Boolean
    Public mnUpdateSeconds As Integer
    Public mbMinShortPrice As Boolean
    Public mfMinShortPrice As Single
    Public mbMaxBidAskSpread As Boolean
    Public mfMaxBidAskSpread As Single
    Public mbMaxBidAskPercent As Boolean
    Public mbMaxSharesPerTrade As Boolean
    Public mnMaxSharesPerTrade As Integer
    Public mbTradeInIncrements As Boolean
    Public mnTradeInIncrements As Integer
    Public mbAllowOddLots As Boolean
    Public mbTrailingChoke As Boolean
    Public mbTickChoke As Boolean
    Public mbChokeInPnts As Boolean
    Private mbShowConfirmation As Boolean
    Public mbDontWarnOnClose As Boolean
    Private mbTradeEqualizer As Boolean
    Private moOTUtility As ZenveLor.IOTUtility

#End Region

    ''' <summary>
    ''' DebuggerNonUserCode makes the debugger step over this constructor. InitializeComponent must
    ''' run first so the WithEvents controls exist before any event wiring or use.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' disposing is False when this is reached from finalization, when other managed objects
        ' must not be touched. components may be Nothing, hence the check.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' This runs in both paths, so the base form releases its own resources whether or not the
        ' container was disposed.
        MyBase.Dispose(disposing)
    End Sub

End Class
