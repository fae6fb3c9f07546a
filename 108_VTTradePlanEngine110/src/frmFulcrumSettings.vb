' Edits an IFulcrum's settings in a modal dialog. Edit fills the combos and fields from the
' fulcrum and waits on ShowDialog. When fnEditPlan is given it shows the strategy controls
' (position expressions and the Trade Plan button); otherwise it shows the chart controls
' (quantity and template). cmdOK_Click writes every field back into that same fulcrum before
' closing with OK, and Edit then returns the trimmed position texts through its ByRef arguments.
' Combo indexes stand for enum values: through manUnits for the cushion units, and directly for
' the rules and the trade condition.
Imports System.IO
Imports System.Collections.Generic

''' <summary>
''' A fulcrum's settings: its trading cushion (beyond the fulcrum, which a trade must cross) and
''' fulcrum cushion (the zone around it, which arms it) with their units, the ATR periods, the
''' armed and trade rules, the sides it trades, how long it stays active and how often it may
''' reactivate. A strategy's Fulcrum block also sets where its long and short fulcrums lie (script
''' expressions) and edits its trade plan; a chart's fulcrum the quantity and template it trades.
''' </summary>
Friend Class frmFulcrumSettings

    Private moFulcrum As IFulcrum
    ''' <summary>
    ''' Set only for a strategy block; cmdTradePlan, its only caller, is visible only then.
    ''' </summary>
    Private mfnEditPlan As Func(Of Boolean)

    ''' <summary>
    ''' Maps a combo index to a unit, in the Points, Percent, ATRs order of the unit combos. Reading
    ''' a unit uses Array.IndexOf, and writing one indexes this array.
    ''' </summary>
    Private Shared ReadOnly manUnits() As IOrder.enuOffsetUnit = {IOrder.enuOffsetUnit.enuOffsetUnitPoints, IOrder.enuOffsetUnit.enuOffsetUnitPercent, IOrder.enuOffsetUnit.enuOffsetUnitATR}

    Public Sub New()
        InitializeComponent()
        Dim sIcon As String = modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico"
        If File.Exists(sIcon) Then Me.Icon = New Icon(sIcon)
    End Sub

    Protected Overrides Sub TranslateForm()
        chkTradingCushion.Text = TL("Trading cushion:")
        chkFulcrumCushion.Text = TL("Fulcrum cushion:")
        lblATR.Text = TL("ATR periods:")
        lblArmedRule.Text = TL("Armed when:")
        lblTradeRule.Text = TL("Trades when:")
        lblTradeCondition.Text = TL("Trades:")
        lblPeriods.Text = TL("Bars active:")
        chkAlwaysActive.Text = TL("Always active")
        lblReactivate.Text = TL("Reactivations:")
        chkAdjustPosition.Text = TL("A reactivated fulcrum moves to its new bar")
        chkRespectDirection.Text = TL("Trade in the direction of the signal only")
        chkArmWithinZone.Text = TL("Arm within the fulcrum cushion")
        lblPositionLong.Text = TL("Long fulcrum at:")
        lblPositionShort.Text = TL("Short fulcrum at:")
        lblQuantity.Text = TL("Quantity:")
        lblTemplate.Text = TL("Trade plan:")
        cmdTradePlan.Text = TL("Trade &Plan...")
        cmdOK.Text = TL("OK")
        cmdCancel.Text = TL("Cancel")
    End Sub

    ''' <summary>
    ''' Shows the fulcrum (the caller's copy) and, on OK, writes the settings back into it. With
    ''' fnEditPlan it is a strategy block's (positions and the Trade Plan button), else a chart's
    ''' (quantity and one of asTemplates).
    ''' </summary>
    Friend Function Edit(ByVal oFulcrum As IFulcrum, ByVal sCaption As String, ByRef sPositionLong As String, ByRef sPositionShort As String, ByVal fnEditPlan As Func(Of Boolean), ByVal asTemplates As List(Of String), ByVal bReadOnly As Boolean) As Boolean
        Dim bStrategy As Boolean = fnEditPlan IsNot Nothing
        moFulcrum = oFulcrum
        mfnEditPlan = fnEditPlan
        Me.Text = sCaption
        ' Items are added on each call without clearing, so each form instance serves a single
        ' Edit.
        For Each oCombo As ComboBox In New ComboBox() {cboTradingUnit, cboFulcrumUnit}
            oCombo.Items.AddRange(New Object() {TL("Points"), TL("Percent"), TL("ATRs")})
        Next
        For Each oCombo As ComboBox In New ComboBox() {cboArmedRule, cboTradeRule}
            ' In the order of IFulcrum.enuFulcrumArmedRule and enuFulcrumTradeRule.
            oCombo.Items.AddRange(New Object() {TL("The last trade crosses the level"), TL("A bar closes through the level")})
        Next
        cboTradeCondition.Items.AddRange(New Object() {TL("Longs"), TL("Shorts"), TL("Longs and Shorts")})
        With oFulcrum
            chkTradingCushion.Checked = .TradingCushionActive
            txtTradingCushion.Text = CStr(.TradingCushion)
            ' A unit not in manUnits gives an IndexOf of -1, which is clamped to 0. The combo then
            ' shows Points, and OK would save Points.
            cboTradingUnit.SelectedIndex = Math.Max(Array.IndexOf(manUnits, .TradingCushionUnit), 0)
            chkFulcrumCushion.Checked = .FulcrumCushionActive
            txtFulcrumCushion.Text = CStr(.FulcrumCushion)
            cboFulcrumUnit.SelectedIndex = Math.Max(Array.IndexOf(manUnits, .FulcrumCushionUnit), 0)
            txtATR.Text = CStr(.ATRPeriods)
            ' The enum value is used directly as the item index, so it must be 0 or 1 here (0 to 2
            ' for the trade condition) to be a valid selection.
            cboArmedRule.SelectedIndex = CInt(.ArmedRule)
            cboTradeRule.SelectedIndex = CInt(.TradeRule)
            cboTradeCondition.SelectedIndex = CInt(.TradeCondition)
            txtPeriods.Text = CStr(.PeriodsActive)
            chkAlwaysActive.Checked = .AlwaysActive
            txtReactivate.Text = CStr(.ReActivateCount)
            chkAdjustPosition.Checked = .AdjustPosition
            chkRespectDirection.Checked = .RespectSignalDirection
            chkArmWithinZone.Checked = .ArmWithinZone
            txtQuantity.Text = CStr(.InitialQuantity)
        End With
        txtPositionLong.Text = sPositionLong
        txtPositionShort.Text = sPositionShort
        For Each oControl As Control In New Control() {lblPositionLong, txtPositionLong, lblPositionShort, txtPositionShort, cmdTradePlan}
            oControl.Visible = bStrategy
        Next
        For Each oControl As Control In New Control() {lblQuantity, txtQuantity, cboTemplate}
            oControl.Visible = Not bStrategy
        Next
        If asTemplates IsNot Nothing Then cboTemplate.Items.AddRange(asTemplates.ToArray)
        ' A TradePlan missing from the list gives index -1, no selection, and cmdOK then leaves
        ' TradePlan unchanged.
        cboTemplate.SelectedIndex = cboTemplate.Items.IndexOf(oFulcrum.TradePlan)
        ' When read-only, the dialog can only close without OK. Edit then returns False and the
        ' ByRef positions keep their values.
        cmdOK.Enabled = Not bReadOnly

        ' When ShowDialog returns OK, cmdOK_Click has already written into oFulcrum. Any other
        ' result returns before the position strings change.
        If ShowDialog() <> DialogResult.OK Then Return False
        sPositionLong = txtPositionLong.Text.Trim
        sPositionShort = txtPositionShort.Text.Trim
        Return True
    End Function

    Private Shared Function Number(ByVal oText As TextBox) As Single
        Dim fValue As Single
        ' Text that does not parse leaves fValue at 0, so an empty or invalid field saves as 0.
        Single.TryParse(oText.Text, fValue)
        Return fValue
    End Function

    Private Sub cmdTradePlan_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdTradePlan.Click
        mfnEditPlan()
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        With moFulcrum
            .TradingCushionActive = chkTradingCushion.Checked
            .TradingCushion = Number(txtTradingCushion)
            .TradingCushionUnit = manUnits(cboTradingUnit.SelectedIndex)
            .FulcrumCushionActive = chkFulcrumCushion.Checked
            .FulcrumCushion = Number(txtFulcrumCushion)
            .FulcrumCushionUnit = manUnits(cboFulcrumUnit.SelectedIndex)
            ' CInt rounds a Single to the nearest integer, with halves going to even: 14.5 gives
            ' 14 and 15.5 gives 16.
            .ATRPeriods = CInt(Number(txtATR))
            .ArmedRule = CType(cboArmedRule.SelectedIndex, IFulcrum.enuFulcrumArmedRule)
            .TradeRule = CType(cboTradeRule.SelectedIndex, IFulcrum.enuFulcrumTradeRule)
            .TradeCondition = CType(cboTradeCondition.SelectedIndex, IFulcrum.enuFulcrumTradeCondition)
            .PeriodsActive = CInt(Number(txtPeriods))
            .AlwaysActive = chkAlwaysActive.Checked
            .ReActivateCount = CInt(Number(txtReactivate))
            .AdjustPosition = chkAdjustPosition.Checked
            .RespectSignalDirection = chkRespectDirection.Checked
            .ArmWithinZone = chkArmWithinZone.Checked
            ' While the dialog is shown, Visible reflects what Edit set. So the quantity is
            ' written only for a chart's fulcrum, and the template only when one is selected.
            If txtQuantity.Visible Then .InitialQuantity = Number(txtQuantity)
            If cboTemplate.Visible AndAlso cboTemplate.SelectedIndex >= 0 Then .TradePlan = CStr(cboTemplate.SelectedItem)
        End With
        ' Setting DialogResult closes the modal dialog and makes ShowDialog in Edit return OK.
        Me.DialogResult = DialogResult.OK
    End Sub

End Class
