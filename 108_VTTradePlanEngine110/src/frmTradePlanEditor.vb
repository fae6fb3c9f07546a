' Edits a trade plan template in place through three linked lists: the steps of the current plan,
' the conditions of the chosen step, and the orders of the chosen condition. FillSteps,
' FillConditions and FillOrders each rebuild one list and then set its selection, and that
' selection event fills the level below, so one change at the top flows down to the order fields.
' The shared flag mbFilling is raised while code sets controls, so change handlers skip writing
' those values back into the template. The Current functions work out the chosen object from the
' list indexes on each call rather than keeping it. Every edit goes straight into the object
' passed to Edit, even when the dialog is cancelled.
Imports System.IO
Imports System.Collections.Generic

''' <summary>
''' The trade plan editor: a template's name and target, its long plan and, unless the short plan
''' mirrors the long one, its short plan; each plan's steps, each step's conditions (orders at
''' once, a stop to reach, or a stop and then orders; and the step that follows) and each
''' condition's orders (action, type, share of the plan's quantity, stop and limit offsets from
''' the price, time in force). A strategy's trade plan block also sets which sides it enters.
''' </summary>
Friend Class frmTradePlanEditor

    ''' <summary>
    ''' Gives the stop names and stop objects for conditions, and the template names used for the
    ''' duplicate check in cmdOK_Click.
    ''' </summary>
    Private moManager As CTradePlanManager
    ''' <summary>
    ''' The object every handler writes into; Edit hands the same object back through oTemplate.
    ''' </summary>
    Private moTemplate As ITradePlanTemplate
    ''' <summary>The name the template is kept under by the manager; Nothing for a strategy's own plan.</summary>
    Private msOriginalName As String
    ''' <summary>
    ''' True while code fills or changes controls; handlers test it to ignore the events their own
    ''' updates raise. It is a plain flag, not a count, so an inner fill that clears it also clears
    ''' it for the caller.
    ''' </summary>
    Private mbFilling As Boolean

    ''' <summary>
    ''' These tables map a combo index to an enum value. Actions and order types are added to their
    ''' combos by walking these arrays, but units, condition types and TIFs are added as fixed text
    ''' in Edit, so those must be reordered together with it.
    ''' </summary>
    Private Shared ReadOnly manActions() As IOrder.enuOrderAction = {IOrder.enuOrderAction.enuBuy, IOrder.enuOrderAction.enuSell, IOrder.enuOrderAction.enuSellShort, IOrder.enuOrderAction.enuCover}
    Private Shared ReadOnly manOrderTypes() As IOrder.enuOrderType = {IOrder.enuOrderType.enuMarket, IOrder.enuOrderType.enuLimit, IOrder.enuOrderType.enuStopMarket, IOrder.enuOrderType.enuStopLimit}
    Private Shared ReadOnly manUnits() As IOrder.enuOffsetUnit = {IOrder.enuOffsetUnit.enuOffsetUnitPoints, IOrder.enuOffsetUnit.enuOffsetUnitPercent}
    Private Shared ReadOnly manConditionTypes() As ITradeCondition.enuConditionType = {ITradeCondition.enuConditionType.enuOrder, ITradeCondition.enuConditionType.enuVirtual, ITradeCondition.enuConditionType.enuBoth}
    Private Shared ReadOnly manTIFs() As IOrder.enuTimeInForce = {IOrder.enuTimeInForce.enuDay, IOrder.enuTimeInForce.enuGTC}

    Public Sub New()
        InitializeComponent()
        Dim sIcon As String = modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico"
        ' The icon is optional and is loaded only when the file is there.
        If File.Exists(sIcon) Then Me.Icon = New Icon(sIcon)
    End Sub

    Protected Overrides Sub TranslateForm()
        lblName.Text = TL("Name:")
        lblTarget.Text = TL("Trades:")
        lblEntry.Text = TL("Enter:")
        lblSide.Text = TL("Plan:")
        chkCopyLong.Text = TL("The short plan mirrors the long plan")
        lblSteps.Text = TL("Steps")
        cmdAddStep.Text = TL("Add")
        cmdRemoveStep.Text = TL("Remove")
        lblConditions.Text = TL("Conditions of the step")
        cmdAddCondition.Text = TL("Add Condition")
        cmdRemoveCondition.Text = TL("Remove")
        lblConditionType.Text = TL("When:")
        lblStop.Text = TL("Stop:")
        lblNextStep.Text = TL("Then:")
        lblOrders.Text = TL("Orders of the condition")
        cmdAddOrder.Text = TL("Add Order")
        cmdRemoveOrder.Text = TL("Remove")
        lblAction.Text = TL("Action:")
        lblOrderType.Text = TL("Order type:")
        lblQuantityPercent.Text = TL("% of plan:")
        lblTIF.Text = TL("TIF:")
        lblStopOffset.Text = TL("Stop offset:")
        lblLimitOffset.Text = TL("Limit offset:")
        lblOffsetUnit.Text = TL("Offsets in:")
        cmdOK.Text = TL("OK")
        cmdCancel.Text = TL("Cancel")
    End Sub

    ''' <summary>
    ''' Shows the template (a copy the caller owns) for editing; True with oTemplate and
    ''' nEntryType (shown with bEntryType, a strategy's sides) changed when the user chose OK.
    ''' sOriginalName is the name the manager keeps it under ("" for a new one), Nothing for a
    ''' template the caller keeps (a strategy's, a running plan's).
    ''' </summary>
    Friend Function Edit(ByVal oManager As CTradePlanManager, ByRef oTemplate As ITradePlanTemplate, ByRef nEntryType As ITradePlan.enuEntryType, ByVal bEntryType As Boolean, ByVal sOriginalName As String, ByVal sCaption As String, ByVal bReadOnly As Boolean) As Boolean
        moManager = oManager
        moTemplate = oTemplate
        msOriginalName = sOriginalName
        Me.Text = sCaption
        mbFilling = True
        ' The combos are filled while mbFilling is True, so the selections set below do not write
        ' back into the template.
        cboTarget.Items.AddRange(New Object() {TL("Stocks/Futures"), TL("Options"), TL("Spreads")})
        cboEntry.Items.AddRange(New Object() {TL("Longs"), TL("Shorts"), TL("Longs and Shorts")})
        cboSide.Items.AddRange(New Object() {TL("Long plan"), TL("Short plan")})
        cboConditionType.Items.AddRange(New Object() {TL("At once: orders"), TL("Stop reached"), TL("Stop reached: orders")})
        cboStop.Items.AddRange(moManager.StopNames.ToArray)
        For Each nAction As IOrder.enuOrderAction In manActions
            cboAction.Items.Add(COrderUtils.OrderActionToString(nAction))
        Next
        For Each nType As IOrder.enuOrderType In manOrderTypes
            cboOrderType.Items.Add(COrderUtils.OrderTypeToString(nType))
        Next
        cboOffsetUnit.Items.AddRange(New Object() {TL("Points"), TL("Percent")})
        cboTIF.Items.AddRange(New Object() {TL("Day"), TL("GTC")})
        grdStopParams.Columns.Add("Parameter", TL("Parameter"))
        grdStopParams.Columns.Add("Value", TL("Value"))
        grdStopParams.Columns(0).ReadOnly = True
        grdStopParams.Columns(0).Width = 140
        grdStopParams.Columns(1).Width = 70

        txtName.Text = moTemplate.TemplateName
        ' The enum value is used as the index, so the three target texts must follow the enum's
        ' order; cboTarget_SelectedIndexChanged casts the index back the same way.
        cboTarget.SelectedIndex = CInt(moTemplate.Target)
        lblEntry.Visible = bEntryType
        cboEntry.Visible = bEntryType
        ' The entry type maps to index value minus 1, and 0 shows as "Longs and Shorts". For
        ' example, 1 selects index 0 ("Longs"), while 0 selects index 2, which OK writes back as 2
        ' + 1 = 3.
        cboEntry.SelectedIndex = If(nEntryType = 0, 2, CInt(nEntryType) - 1)
        chkCopyLong.Checked = moTemplate.CopyLong
        cboSide.SelectedIndex = 0
        ' When the short plan mirrors the long one, CurrentPlan always gives the long plan, so
        ' choosing a side would do nothing.
        cboSide.Enabled = Not moTemplate.CopyLong
        ' A read-only view can only be cancelled; the controls still change the object.
        cmdOK.Enabled = Not bReadOnly
        mbFilling = False
        ' This runs after mbFilling is cleared, so selecting the first step fills its conditions
        ' and orders.
        FillSteps(0)

        ' The result is OK only when cmdOK_Click sets DialogResult after the name and plan checks
        ' pass.
        If ShowDialog() <> DialogResult.OK Then Return False
        oTemplate = moTemplate
        ' The entry type is written back only when its combo was shown.
        If bEntryType Then nEntryType = CType(cboEntry.SelectedIndex + 1, ITradePlan.enuEntryType)
        Return True
    End Function

#Region "Plans and steps"
    Private Function CurrentPlan() As ITradePlan
        ' With CopyLong set, the short side still edits the long plan.
        If cboSide.SelectedIndex = 1 AndAlso Not moTemplate.CopyLong Then Return moTemplate.ShortPlan
        Return moTemplate.LongPlan
    End Function

    Private Function CurrentStep() As ITradeStep
        ' Covers an empty list (index -1) and an index left over from before the steps changed.
        If lstSteps.SelectedIndex < 0 OrElse lstSteps.SelectedIndex >= CurrentPlan.Steps.Count Then Return Nothing
        Return CurrentPlan.Steps(lstSteps.SelectedIndex)
    End Function

    Private Function CurrentCondition() As ITradeCondition
        Dim oStep As ITradeStep = CurrentStep()
        If oStep Is Nothing OrElse lstConditions.SelectedIndex < 0 OrElse lstConditions.SelectedIndex >= oStep.Conditions.Count Then Return Nothing
        Return oStep.Conditions(lstConditions.SelectedIndex)
    End Function

    Private Function CurrentOrder() As ITradePlanOrder
        Dim oCondition As ITradeCondition = CurrentCondition()
        If oCondition Is Nothing OrElse lstOrders.SelectedIndex < 0 OrElse lstOrders.SelectedIndex >= oCondition.Orders.Count Then Return Nothing
        Return oCondition.Orders(lstOrders.SelectedIndex)
    End Function

    ''' <summary>
    ''' Steps are zero-based inside the plan and shown one-based, so 0 shows as "Step 1". A negative
    ''' number stands for the end of the plan.
    ''' </summary>
    Private Function StepText(ByVal nStep As Integer) As String
        If nStep < 0 Then Return TL("End the plan")
        Return TL("Step %1", CStr(nStep + 1))
    End Function

    Private Sub FillSteps(ByVal nSelect As Integer)
        Dim oPlan As ITradePlan = CurrentPlan()
        mbFilling = True
        lstSteps.Items.Clear()
        cboNextStep.Items.Clear()
        ' The combo index equals a condition's NextStep value: index 0 is the end, and index k is
        ' step k. The first step is never offered, since 0 means the end. With three steps the
        ' items are End, Step 2 and Step 3, so NextStep 2 shows as "Step 3".
        cboNextStep.Items.Add(StepText(-1))
        For nStep As Integer = 0 To oPlan.Steps.Count - 1
            Dim asConditions As New List(Of String)
            For Each oCondition As ITradeCondition In oPlan.Steps(nStep).Conditions
                asConditions.Add(oCondition.ConditionSummary)
            Next
            lstSteps.Items.Add(StepText(nStep) & ": " & String.Join(", ", asConditions))
            If nStep > 0 Then cboNextStep.Items.Add(StepText(nStep))
        Next
        mbFilling = False
        If lstSteps.Items.Count > 0 Then
            ' The requested index is clamped: -1 (after the first step is removed) becomes 0, and
            ' a value past the end becomes the last item. The list was just cleared, so this
            ' always raises the selection event that fills the conditions.
            lstSteps.SelectedIndex = Math.Min(Math.Max(nSelect, 0), lstSteps.Items.Count - 1)
        Else
            ' With no steps there is no selection event, so the condition and order lists are
            ' cleared directly.
            FillConditions(0)
        End If
        cmdRemoveStep.Enabled = lstSteps.Items.Count > 0
        cmdAddCondition.Enabled = lstSteps.Items.Count > 0
    End Sub

    Private Sub lstSteps_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lstSteps.SelectedIndexChanged
        If Not mbFilling Then FillConditions(0)
    End Sub

    Private Function EntryAction() As IOrder.enuOrderAction
        ' A long plan enters with Buy and leaves with Sell; a short plan enters with Sell Short
        ' and leaves with Cover.
        Return If(CurrentPlan.LongSide, IOrder.enuOrderAction.enuBuy, IOrder.enuOrderAction.enuSellShort)
    End Function

    Private Function ExitAction() As IOrder.enuOrderAction
        Return If(CurrentPlan.LongSide, IOrder.enuOrderAction.enuSell, IOrder.enuOrderAction.enuCover)
    End Function

    ''' <summary>A condition that sends one market order at once: the entry in the first step, an exit later.</summary>
    Friend Shared Function NewOrderCondition(ByVal nAction As IOrder.enuOrderAction) As ITradeCondition
        Dim oCondition As New CTradeCondition With {.ConditionType = ITradeCondition.enuConditionType.enuOrder}
        ' A QuantityPercent of 100 takes the whole quantity of the plan.
        oCondition.Orders.Add(New CTradePlanOrder With {.OrderAction = nAction, .OrderType = IOrder.enuOrderType.enuMarket, .QuantityPercent = 100})
        Return oCondition
    End Function

    ''' <summary>A new last step; the conditions that ended the plan go on to it.</summary>
    Private Sub cmdAddStep_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAddStep.Click
        Dim oPlan As ITradePlan = CurrentPlan()
        Dim oStep As New CTradeStep
        ' Conditions of the old last step that ended the plan (NextStep 0) now point at the new
        ' step's index. For example, with 2 steps they get NextStep 2, the index the appended step
        ' will have.
        If oPlan.Steps.Count > 0 Then
            For Each oCondition As ITradeCondition In oPlan.Steps(oPlan.Steps.Count - 1).Conditions
                If oCondition.NextStep = 0 Then oCondition.NextStep = oPlan.Steps.Count
            Next
        End If
        ' The first step of a plan gets an entry order; any later step gets an exit order.
        oStep.Conditions.Add(NewOrderCondition(If(oPlan.Steps.Count = 0, EntryAction(), ExitAction())))
        oPlan.AddTradeStep(oStep)
        FillSteps(oPlan.Steps.Count - 1)
    End Sub

    Private Sub cmdRemoveStep_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdRemoveStep.Click
        If CurrentStep() Is Nothing Then Exit Sub
        Dim nStep As Integer = lstSteps.SelectedIndex
        CurrentPlan.RemoveTradeStep(nStep)
        ' Selects the step before the removed one; removing the first gives -1, which FillSteps
        ' clamps to 0.
        FillSteps(nStep - 1)
    End Sub

    Private Sub cboTarget_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboTarget.SelectedIndexChanged
        If mbFilling Then Exit Sub
        moTemplate.Target = CType(cboTarget.SelectedIndex, ITradePlanTemplate.enuTemplateTarget)
        ' Both plans are given the same target as the template.
        moTemplate.LongPlan.TemplateTarget = moTemplate.Target
        moTemplate.ShortPlan.TemplateTarget = moTemplate.Target
    End Sub

    ''' <summary>A short plan of its own starts as the long plan turned round.</summary>
    Private Sub chkCopyLong_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkCopyLong.CheckedChanged
        If mbFilling Then Exit Sub
        moTemplate.CopyLong = chkCopyLong.Checked
        ' An existing short plan with steps is kept. Only an empty one is replaced by a clone of
        ' the long plan, built with the manager's stops and turned to the Sell Short direction.
        If Not moTemplate.CopyLong AndAlso moTemplate.ShortPlan.Steps.Count = 0 Then
            Dim oShort As ITradePlan = moTemplate.LongPlan.Clone(moManager.Stops, moManager.OTUtility)
            oShort.SetPlanDirection(IOrder.enuOrderAction.enuSellShort)
            moTemplate.ShortPlan = oShort
        End If
        cboSide.Enabled = Not moTemplate.CopyLong
        ' Setting the index raises cboSide's event while mbFilling is False, so the steps are
        ' filled from the long plan here as well.
        If moTemplate.CopyLong Then cboSide.SelectedIndex = 0
        FillSteps(0)
    End Sub

    Private Sub cboSide_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboSide.SelectedIndexChanged
        If Not mbFilling Then FillSteps(0)
    End Sub
#End Region

#Region "Conditions"
    Private Function ConditionText(ByVal oCondition As ITradeCondition) As String
        ' A NextStep of 0 (or less) reads as the end of the plan.
        Return oCondition.ConditionSummary & " -> " & StepText(If(oCondition.NextStep > 0, oCondition.NextStep, -1))
    End Function

    Private Sub FillConditions(ByVal nSelect As Integer)
        Dim oStep As ITradeStep = CurrentStep()
        mbFilling = True
        lstConditions.Items.Clear()
        If oStep IsNot Nothing Then
            For Each oCondition As ITradeCondition In oStep.Conditions
                lstConditions.Items.Add(ConditionText(oCondition))
            Next
        End If
        mbFilling = False
        If lstConditions.Items.Count > 0 Then
            ' Clamped as in FillSteps; the selection event then shows the condition.
            lstConditions.SelectedIndex = Math.Min(Math.Max(nSelect, 0), lstConditions.Items.Count - 1)
        Else
            ' With no conditions, ShowCondition clears the detail fields, disables them and
            ' empties the orders.
            ShowCondition()
        End If
    End Sub

    Private Sub lstConditions_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lstConditions.SelectedIndexChanged
        If Not mbFilling Then ShowCondition()
    End Sub

    Private Sub ShowCondition()
        Dim oCondition As ITradeCondition = CurrentCondition()
        ' Stays False when no condition is chosen, so the stop controls are disabled.
        Dim bStop As Boolean
        mbFilling = True
        grdStopParams.Rows.Clear()
        If oCondition IsNot Nothing Then
            ' An unknown condition type gives -1, which is shown as the first entry. This only
            ' affects the display, because mbFilling is True.
            cboConditionType.SelectedIndex = Math.Max(Array.IndexOf(manConditionTypes, oCondition.ConditionType), 0)
            bStop = oCondition.ConditionType <> ITradeCondition.enuConditionType.enuOrder
            ' The stop is found by its name. A missing name is treated as "" and a name not in the
            ' list leaves the combo blank; a plain order condition shows no stop at all.
            cboStop.SelectedIndex = If(bStop, cboStop.Items.IndexOf(If(oCondition.StopInfo.sName, "")), -1)
            If bStop Then
                For nIndex As Integer = 0 To oCondition.StopInfo.nNumParams - 1
                    ' Rows.Add returns the new row's index. Its Tag keeps the parameter index, so
                    ' grdStopParams_CellValueChanged writes to the right parameter.
                    grdStopParams.Rows(grdStopParams.Rows.Add(oCondition.StopInfo.asParamNames(nIndex), oCondition.StopInfo.afParamValues(nIndex))).Tag = nIndex
                Next
            End If
            ' A NextStep past the last listed step is shown as the last item.
            cboNextStep.SelectedIndex = Math.Min(oCondition.NextStep, cboNextStep.Items.Count - 1)
        End If
        For Each oControl As Control In New Control() {cboConditionType, cboNextStep, cmdRemoveCondition}
            oControl.Enabled = oCondition IsNot Nothing
        Next
        cboStop.Enabled = bStop
        grdStopParams.Enabled = bStop
        mbFilling = False
        ' The orders always follow the shown condition, including when it is Nothing.
        FillOrders(0)
    End Sub

    Private Sub RefreshConditionText()
        mbFilling = True
        ' Only the chosen condition's line and its step's line are rewritten, so the selections
        ' stay put. The flag keeps the item replacement from re-entering the selection handlers.
        ' Callers run this only when a condition is chosen, which means a step is chosen too.
        lstConditions.Items(lstConditions.SelectedIndex) = ConditionText(CurrentCondition)
        lstSteps.Items(lstSteps.SelectedIndex) = StepText(lstSteps.SelectedIndex) & ": " & String.Join(", ", CurrentStep.Conditions.ConvertAll(Function(c) c.ConditionSummary))
        mbFilling = False
    End Sub

    Private Sub cmdAddCondition_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAddCondition.Click
        Dim oStep As ITradeStep = CurrentStep()
        If oStep Is Nothing Then Exit Sub
        ' A condition on the first step defaults to an entry order; on any other step it defaults
        ' to an exit.
        oStep.Conditions.Add(NewOrderCondition(If(lstSteps.SelectedIndex = 0, EntryAction(), ExitAction())))
        ' Refilling the steps updates the step's summary and reselects it, which selects its first
        ' condition; the next line then moves the selection to the new last condition.
        FillSteps(lstSteps.SelectedIndex)
        lstConditions.SelectedIndex = oStep.Conditions.Count - 1
    End Sub

    Private Sub cmdRemoveCondition_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdRemoveCondition.Click
        If CurrentCondition() Is Nothing Then Exit Sub
        Dim nCondition As Integer = lstConditions.SelectedIndex
        CurrentStep.Conditions.RemoveAt(nCondition)
        FillSteps(lstSteps.SelectedIndex)
        ' Selects the condition before the removed one, or the first.
        If lstConditions.Items.Count > 0 Then lstConditions.SelectedIndex = Math.Max(nCondition - 1, 0)
    End Sub

    ''' <summary>Orders at once, a stop to reach (no orders), or a stop and then its orders.</summary>
    Private Sub cboConditionType_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboConditionType.SelectedIndexChanged
        Dim oCondition As ITradeCondition = CurrentCondition()
        If mbFilling OrElse oCondition Is Nothing Then Exit Sub
        oCondition.ConditionType = manConditionTypes(cboConditionType.SelectedIndex)
        ' A plain order condition needs no stop; both stop types need one.
        oCondition.VirtualType = If(oCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder, ITradeCondition.enuVirtualType.enuNone, ITradeCondition.enuVirtualType.enuStop)
        If oCondition.VirtualType = ITradeCondition.enuVirtualType.enuStop AndAlso oCondition.Stop Is Nothing AndAlso cboStop.Items.Count > 0 Then
            ' The first installed stop is chosen by default. With no stops installed, Stop stays
            ' Nothing.
            oCondition.Stop = moManager.CreateStop(CStr(cboStop.Items(0)))
        End If
        RefreshConditionText()
        ' ShowCondition re-enables the stop controls and refills the orders, which a stop-only
        ' condition hides.
        ShowCondition()
    End Sub

    Private Sub cboStop_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboStop.SelectedIndexChanged
        Dim oCondition As ITradeCondition = CurrentCondition()
        ' Index -1 is set by ShowCondition for conditions without a stop, and it is ignored here.
        If mbFilling OrElse oCondition Is Nothing OrElse cboStop.SelectedIndex < 0 Then Exit Sub
        oCondition.Stop = moManager.CreateStop(CStr(cboStop.SelectedItem))
        RefreshConditionText()
        ' Refills the parameter grid from the condition's StopInfo.
        ShowCondition()
    End Sub

    ''' <summary>
    ''' A stop parameter typed in: the stop takes it (or its stored settings, when the stop is not
    ''' installed) as the parameter of its row's Tag, which a sort of the rows leaves with the row.
    ''' </summary>
    Private Sub grdStopParams_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles grdStopParams.CellValueChanged
        Dim oCondition As ITradeCondition = CurrentCondition()
        Dim fValue As Single
        If mbFilling OrElse oCondition Is Nothing OrElse e.RowIndex < 0 OrElse e.ColumnIndex <> 1 Then Exit Sub
        ' Text that is not a number is ignored; the grid shows it, but the template keeps the old
        ' value.
        If Not Single.TryParse(CStr(grdStopParams.Rows(e.RowIndex).Cells(1).Value), fValue) Then Exit Sub
        If oCondition.Stop IsNot Nothing Then
            oCondition.Stop.ParameterValue(CInt(grdStopParams.Rows(e.RowIndex).Tag)) = fValue
            ' StopInfo, which ShowCondition reads to fill the grid, is brought in line with the
            ' stop object.
            oCondition.RefreshStopInfo()
        Else
            oCondition.StopInfo.afParamValues(CInt(grdStopParams.Rows(e.RowIndex).Tag)) = fValue
        End If
    End Sub

    ''' <summary>Enter in the stop's parameters ends the edit and keeps the value (Mono's grid, moving on, fails past its last row).</summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        If keyData = Keys.Enter AndAlso grdStopParams.ContainsFocus Then
            grdStopParams.EndEdit()
            ' Returning True consumes the key, so the grid does not process it further.
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub cboNextStep_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboNextStep.SelectedIndexChanged
        Dim oCondition As ITradeCondition = CurrentCondition()
        If mbFilling OrElse oCondition Is Nothing Then Exit Sub
        ' The combo index is stored as is (see the comment in FillSteps on how steps map to
        ' indexes).
        oCondition.NextStep = cboNextStep.SelectedIndex
        RefreshConditionText()
    End Sub
#End Region

#Region "Orders"
    Private Shared Function OrderText(ByVal oOrder As ITradePlanOrder) As String
        Dim sText As String = COrderUtils.OrderActionToString(oOrder.OrderAction) & " " & CStr(oOrder.QuantityPercent) & "% " & COrderUtils.OrderTypeToString(oOrder.OrderType)
        ' One unit serves both offsets, because OrderChanged keeps the limit unit equal to the
        ' stop unit. For example, a 50% stop limit with offsets 1 and 2 in percent shows as "...
        ' 50% ... stop 1% limit 2%".
        Dim sUnit As String = If(oOrder.StopOffsetUnit = IOrder.enuOffsetUnit.enuOffsetUnitPercent, "%", "")
        If COrderUtils.IsStopOrder(oOrder.OrderType) Then sText &= " " & TL("stop %1", CStr(oOrder.StopOffset) & sUnit)
        If COrderUtils.IsLimitOrder(oOrder.OrderType) Then sText &= " " & TL("limit %1", CStr(oOrder.LimitOffset) & sUnit)
        Return sText
    End Function

    Private Sub FillOrders(ByVal nSelect As Integer)
        Dim oCondition As ITradeCondition = CurrentCondition()
        ' A stop-only condition shows no orders and none can be added; its Orders list is left
        ' untouched.
        Dim bOrders As Boolean = oCondition IsNot Nothing AndAlso oCondition.ConditionType <> ITradeCondition.enuConditionType.enuVirtual
        mbFilling = True
        lstOrders.Items.Clear()
        If bOrders Then
            For Each oOrder As ITradePlanOrder In oCondition.Orders
                lstOrders.Items.Add(OrderText(oOrder))
            Next
        End If
        mbFilling = False
        cmdAddOrder.Enabled = bOrders
        If lstOrders.Items.Count > 0 Then
            lstOrders.SelectedIndex = Math.Min(Math.Max(nSelect, 0), lstOrders.Items.Count - 1)
        Else
            ShowOrder()
        End If
    End Sub

    Private Sub lstOrders_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lstOrders.SelectedIndexChanged
        If Not mbFilling Then ShowOrder()
    End Sub

    Private Sub ShowOrder()
        Dim oOrder As ITradePlanOrder = CurrentOrder()
        mbFilling = True
        If oOrder IsNot Nothing Then
            ' An action or type missing from the tables gives -1, which leaves the combo blank.
            cboAction.SelectedIndex = Array.IndexOf(manActions, oOrder.OrderAction)
            cboOrderType.SelectedIndex = Array.IndexOf(manOrderTypes, oOrder.OrderType)
            txtQuantityPercent.Text = CStr(oOrder.QuantityPercent)
            txtStopOffset.Text = CStr(oOrder.StopOffset)
            txtLimitOffset.Text = CStr(oOrder.LimitOffset)
            ' Unknown units or TIFs show as Points or Day; this is display only, because mbFilling
            ' is True.
            cboOffsetUnit.SelectedIndex = Math.Max(Array.IndexOf(manUnits, oOrder.StopOffsetUnit), 0)
            cboTIF.SelectedIndex = Math.Max(Array.IndexOf(manTIFs, oOrder.OrderTIF), 0)
        Else
            For Each oText As TextBox In New TextBox() {txtQuantityPercent, txtStopOffset, txtLimitOffset}
                oText.Text = ""
            Next
        End If
        For Each oControl As Control In New Control() {cboAction, cboOrderType, txtQuantityPercent, txtStopOffset, txtLimitOffset, cboOffsetUnit, cboTIF, cmdRemoveOrder}
            oControl.Enabled = oOrder IsNot Nothing
        Next
        ' After all the order controls are enabled, the offset boxes are narrowed to the ones the
        ' order type uses.
        If oOrder IsNot Nothing Then
            txtStopOffset.Enabled = COrderUtils.IsStopOrder(oOrder.OrderType)
            txtLimitOffset.Enabled = COrderUtils.IsLimitOrder(oOrder.OrderType)
        End If
        mbFilling = False
    End Sub

    Private Sub cmdAddOrder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAddOrder.Click
        Dim oCondition As ITradeCondition = CurrentCondition()
        If oCondition Is Nothing Then Exit Sub
        ' Defaults to the same market order at 100% as NewOrderCondition, with an entry action on
        ' the first step and an exit action on later steps.
        oCondition.Orders.Add(New CTradePlanOrder With {.OrderAction = If(lstSteps.SelectedIndex = 0, EntryAction(), ExitAction()), .OrderType = IOrder.enuOrderType.enuMarket, .QuantityPercent = 100})
        FillOrders(oCondition.Orders.Count - 1)
    End Sub

    Private Sub cmdRemoveOrder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdRemoveOrder.Click
        If CurrentOrder() Is Nothing Then Exit Sub
        Dim nOrder As Integer = lstOrders.SelectedIndex
        CurrentCondition.Orders.RemoveAt(nOrder)
        ' Selects the order before the removed one; -1 is clamped to the first.
        FillOrders(nOrder - 1)
    End Sub

    ''' <summary>
    ''' The order as the controls show it. Offsets are measured from the price when the order is
    ''' sent: a buying stop above it and a selling stop below; a buying limit below it and a
    ''' selling limit above (a stop limit's limit lies on its stop's side).
    ''' </summary>
    Private Sub OrderChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboAction.SelectedIndexChanged, cboOrderType.SelectedIndexChanged, cboOffsetUnit.SelectedIndexChanged, cboTIF.SelectedIndexChanged,
                                                                                   txtQuantityPercent.TextChanged, txtStopOffset.TextChanged, txtLimitOffset.TextChanged
        Dim oOrder As ITradePlanOrder = CurrentOrder()
        Dim dValue As Double
        Dim bBuy As Boolean
        If mbFilling OrElse oOrder Is Nothing Then Exit Sub
        ' Every field is read again on any change. A combo with no selection, or text that does
        ' not parse, keeps the order's old value.
        If cboAction.SelectedIndex >= 0 Then oOrder.OrderAction = manActions(cboAction.SelectedIndex)
        If cboOrderType.SelectedIndex >= 0 Then oOrder.OrderType = manOrderTypes(cboOrderType.SelectedIndex)
        If cboTIF.SelectedIndex >= 0 Then oOrder.OrderTIF = manTIFs(cboTIF.SelectedIndex)
        If Double.TryParse(txtQuantityPercent.Text, dValue) Then oOrder.QuantityPercent = CSng(dValue)
        If Double.TryParse(txtStopOffset.Text, dValue) Then oOrder.StopOffset = dValue
        If Double.TryParse(txtLimitOffset.Text, dValue) Then oOrder.LimitOffset = dValue
        If cboOffsetUnit.SelectedIndex >= 0 Then
            oOrder.StopOffsetUnit = manUnits(cboOffsetUnit.SelectedIndex)
            ' One unit combo sets both units.
            oOrder.LimitOffsetUnit = oOrder.StopOffsetUnit
        End If
        bBuy = CTradePlanUtils.IsBuy(oOrder.OrderAction)
        oOrder.StopOffsetDirection = If(bBuy, IOrder.enuOffsetDirection.enuAboveClose, IOrder.enuOffsetDirection.enuBelowClose)
        ' Xor turns the limit side round for stop limits. A Buy limit sits below the price, but a
        ' Buy stop limit sits above it. For example, a Sell stop limit gives False Xor True =
        ' True, so its limit is below, like its stop.
        oOrder.LimitOffsetDirection = If(bBuy Xor oOrder.OrderType = IOrder.enuOrderType.enuStopLimit, IOrder.enuOffsetDirection.enuBelowClose, IOrder.enuOffsetDirection.enuAboveClose)
        txtStopOffset.Enabled = COrderUtils.IsStopOrder(oOrder.OrderType)
        txtLimitOffset.Enabled = COrderUtils.IsLimitOrder(oOrder.OrderType)
        ' Replacing the item's text is guarded, so it does not re-enter the selection handlers.
        mbFilling = True
        lstOrders.Items(lstOrders.SelectedIndex) = OrderText(oOrder)
        mbFilling = False
    End Sub
#End Region

    ''' <summary>The template must hold a working plan; a template the manager keeps needs a name no other template has.</summary>
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        Dim sName As String = txtName.Text.Trim
        Dim sError As String = ""
        Dim bWarning As Boolean
        Dim nError As ITradePlan.enuValidationError
        ' Names are checked only for templates the manager keeps. The name may keep its own
        ' original name in any case; a new template has "" as its original, so any existing name
        ' clashes.
        If msOriginalName IsNot Nothing Then
            If sName.Length = 0 Then
                sError = TL("The template has no name.")
            ElseIf Not String.Equals(sName, msOriginalName, StringComparison.OrdinalIgnoreCase) AndAlso moManager.TemplateNames.Exists(Function(s) String.Equals(s, sName, StringComparison.OrdinalIgnoreCase)) Then
                sError = TL("The template '%1' already exists.", sName)
            End If
        End If
        ' The trimmed name is stored even when a check fails.
        moTemplate.TemplateName = sName
        ' Validate runs only after the name checks pass, and it fills sError when the plan is
        ' rejected. Setting DialogResult closes the modal dialog.
        If sError.Length = 0 AndAlso moTemplate.Validate(Nothing, bWarning, nError, sError) Then
            Me.DialogResult = DialogResult.OK
        Else
            MessageBox.Show(Me, sError, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

End Class
