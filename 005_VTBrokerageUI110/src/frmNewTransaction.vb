' A dialog for adding or editing one position transaction. Initialize fills the order and type
' lists from the base order support and, when editing, loads the given transaction into the
' fields. OK runs ValidateInput and closes with DialogResult.OK only when every field passes. The
' caller then calls GetValues to build the transaction back from the fields, with a signed
' quantity and an amount net of commission. manOrderActions and manOrderTypes are filled by
' Initialize and indexed by GetValues through the combos' selected indexes, so Initialize must run
' first.
Imports System.Math
Imports ZenveLor
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports ZenveLor.IOrder.enuOrderType
Imports ZenveLor.enuSymbolType
Imports ZenveLor.IPosition.TypePositionTransaction
Imports VelnoMex.COrderUtils
Imports VelnoMex.modUtility

Friend Class frmNewTransaction
    Inherits frmBase

    ''' <summary>
    ''' Actions that the order support reports for stop-market orders on the symbol type. cmbOrder
    ''' shows only the Buy and Sell entries from this array.
    ''' </summary>
    Private manOrderActions() As IOrder.enuOrderAction
    ''' <summary>
    ''' Order types for the symbol type, added to cmbType in the same order.
    ''' </summary>
    Private manOrderTypes() As IOrder.enuOrderType

    Protected Overrides Sub TranslateForm()

        fraPositionDetails.Text = TL("Position Details")

        lblDate.Text = TL("Date:")
        lblOrder.Text = TL("Order:")
        lblType.Text = TL("Type:")
        lblQuantity.Text = TL("Quantity:")
        lblPrice.Text = TL("Price:")
        lblCommission.Text = TL("Commission:")

        cmdCancel.Text = TL("&Cancel")
        cmdSave.Text = TL("&OK")

    End Sub

    ''' <summary>
    ''' Closes with a Cancel result. Exceptions that pass FilterNativeException, which also fills
    ''' strNativeStack, are logged with the native stack appended.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click

        Const strProcName As String = "cmdCancel_Click"
        Dim strNativeStack As String = String.Empty

        Try

            DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()

        Catch exException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeStack)
            LogError(exException, Err.Number, Err.Description, exException.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStack, True)
        End Try

    End Sub

    Private Sub cmdSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSave.Click

        Const strProcName As String = "cmdSave_Click"
        Dim strNativeStack As String = String.Empty

        Try

            If ValidateInput() Then
                DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            End If

        Catch exException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeStack)
            LogError(exException, Err.Number, Err.Description, exException.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Letters and other keys are dropped by setting Handled. Digits, control keys such as
    ''' backspace, and punctuation such as the decimal point pass through. Pasted text is not
    ''' filtered here, so ValidateInput checks the values again.
    ''' </summary>
    Private Sub Numeric_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtQuantity.KeyPress, txtCommission.KeyPress, txtPrice.KeyPress

        Const strProcName As String = "Numeric_KeyPress"
        Dim strNativeStack As String = String.Empty

        Try

            If Not (Char.IsDigit(e.KeyChar) Or Char.IsControl(e.KeyChar) Or Char.IsPunctuation(e.KeyChar)) Then
                e.Handled = True
            End If

        Catch exException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeStack)
            LogError(exException, Err.Number, Err.Description, exException.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStack, True)
        End Try

    End Sub

    Friend Sub Initialize(ByVal oTransaction As IPosition.TypePositionTransaction, ByVal bNewTransaction As Boolean, ByVal nSymbolType As enuSymbolType)

        Dim bRequiresPremium As Boolean
        Dim i As Integer
        Dim oOrderSupport As IOrderSupport

        oOrderSupport = GetBaseOrderSupport()
        oOrderSupport.GetOrderTypes(nSymbolType, manOrderTypes)
        ' Only the action list is kept from this call; the two Nothing outputs and
        ' bRequiresPremium go unused.
        oOrderSupport.GetOrderTypeSupport(nSymbolType, IOrder.enuOrderType.enuStopMarket, manOrderActions, Nothing, Nothing, bRequiresPremium)

        cmbOrder.Items.Clear()
        For i = 0 To manOrderActions.Length - 1
            ' Only Buy and Sell are offered. Short and cover transactions are folded into these
            ' two when editing.
            If manOrderActions(i) = IOrder.enuOrderAction.enuBuy Or manOrderActions(i) = IOrder.enuOrderAction.enuSell Then
                cmbOrder.Items.Add(OrderActionToString(manOrderActions(i)))
            End If
        Next i

        cmbType.Items.Clear()
        For i = 0 To manOrderTypes.Length - 1
            cmbType.Items.Add(OrderTypeToString(manOrderTypes(i)))
        Next i

        If Not bNewTransaction Then
            txtDate.Text = oTransaction.dTransDate
            ' Forex prices are shown with 5 decimals and all others with 2.
            txtPrice.Text = FormatNumber(oTransaction.dPrice, TIIf(nSymbolType = enuSymbolType.enuSymbolTypeForex, 5, 2))
            ' The quantity is shown unsigned because GetValues takes the sign from the action. For
            ' example, a stored -100 shows as 100.
            txtQuantity.Text = Abs(oTransaction.fQuantity).ToString()
            txtCommission.Text = FormatNumber(oTransaction.dCommission, 2)

            ' SellShort is mapped to Sell and Cover to Buy so the selection matches one of the
            ' listed entries.
            If oTransaction.nOrderAction = IOrder.enuOrderAction.enuSellShort Then oTransaction.nOrderAction = IOrder.enuOrderAction.enuSell
            If oTransaction.nOrderAction = IOrder.enuOrderAction.enuCover Then oTransaction.nOrderAction = IOrder.enuOrderAction.enuBuy

            cmbOrder.SelectedItem = OrderActionToString(oTransaction.nOrderAction)
            cmbType.SelectedItem = OrderTypeToString(oTransaction.nOrderType)
        Else
            ' A new transaction starts on the first entry of each list. Setting index 0 on an
            ' empty combo throws.
            cmbOrder.SelectedIndex = 0
            cmbType.SelectedIndex = 0
        End If

        ' "Add " or "Edit " is joined to the rest before translation, so TL receives the whole
        ' phrase.
        Text = TL(IIf(bNewTransaction, "Add ", "Edit ") & "Position Transaction")

    End Sub

    Friend Sub GetValues(ByVal oPosition As IPosition, ByVal oOTUtility As IOTUtility, ByVal oDataManager As IDataManager, ByRef oTransaction As IPosition.TypePositionTransaction)

        ' Expects ValidateInput to have passed, since CDate, CSng and CDbl throw on bad text.
        oTransaction.dTransDate = CDate(txtDate.Text)
        oTransaction.nOrderAction = manOrderActions(cmbOrder.SelectedIndex)
        oTransaction.nOrderType = manOrderTypes(cmbType.SelectedIndex)

        ' Buy and SellShort give a positive quantity, and Sell and Cover give a negative one. For
        ' example, Sell 100 stores -100. Any other action leaves fQuantity unchanged.
        Select Case oTransaction.nOrderAction
            Case IOrder.enuOrderAction.enuBuy, IOrder.enuOrderAction.enuSellShort
                oTransaction.fQuantity = CSng(txtQuantity.Text)
            Case IOrder.enuOrderAction.enuSell, IOrder.enuOrderAction.enuCover
                oTransaction.fQuantity = -CSng(txtQuantity.Text)
        End Select

        oTransaction.dPrice = CDbl(txtPrice.Text)
        oTransaction.dCommission = CDbl(txtCommission.Text)

        ' Futures, forex and options use the margin-based calculation, and everything else uses
        ' the stock calculation. Both calculations receive the negated quantity.
        If oPosition.SymbolType = enuSymbolType.enuSymbolTypeFuture OrElse oPosition.SymbolType = enuSymbolType.enuSymbolTypeForex _
                OrElse oPosition.SymbolType = enuSymbolType.enuSymbolTypeOption Then
            oTransaction.dAmount = SyvaNo.modCalculations.CalcMarginBasedOpenPL(oPosition, oTransaction.dPrice, -oTransaction.fQuantity, oOTUtility, oDataManager)
        Else
            oTransaction.dAmount = SyvaNo.modCalculations.CalcStocksOpenPL(-oTransaction.fQuantity, oTransaction.dPrice)
        End If

        ' For example, an amount of 500 with commission 10 gives 490.
        oTransaction.dAmount = oTransaction.dAmount - oTransaction.dCommission 'deduct the commission

    End Sub

    Private Function ValidateInput() As Boolean

        ' The current time is read once, so the future-date check compares against a single
        ' moment.
        Dim dNow As Date = Now()
        Dim dTransDate As Date
        ' Stays True only if no check below returns False.
        ValidateInput = True

        If Not IsDate(txtDate.Text) Then
            MsgBox(TL("The given transaction date is invalid.  Please re-enter."), MsgBoxStyle.Information, TL("Invalid Date"))
            Return False
        Else
            dTransDate = CDate(txtDate.Text)
            ' Any time later than now is rejected, even later on the same day.
            If dTransDate > dNow Then
                MsgBox(TL("You cannot enter positions into the future.  Please re-enter."), MsgBoxStyle.Information, TL("Invalid Date"))
                Return False
            End If
        End If

        ' Price and quantity must be strictly positive, while commission may be zero.
        If Not IsNumeric(txtPrice.Text) OrElse CSng(txtPrice.Text) <= 0 Then
            MsgBox(TL("The given price is invalid.  Please re-enter."), MsgBoxStyle.Information, TL("Invalid Price"))
            Return False
        End If

        If Not IsNumeric(txtQuantity.Text) OrElse CSng(txtQuantity.Text) <= 0 Then
            MsgBox(TL("The given quantity is invalid.  Please re-enter."), MsgBoxStyle.Information, TL("Invalid Quantity"))
            Return False
        End If

        If Not IsNumeric(txtCommission.Text) OrElse CSng(txtCommission.Text) < 0 Then
            MsgBox(TL("The given commission is invalid.  Please re-enter."), MsgBoxStyle.Information, TL("Invalid Commission"))
            Return False
        End If

        ' The commission may not exceed the gross amount. For example, 10 units at 2.50 give a
        ' gross of 25, so 25 is accepted and 30 is rejected.
        If CSng(txtCommission.Text) > CSng(txtQuantity.Text) * CSng(txtPrice.Text) Then 'cannot cost more than bought
            MsgBox(TL("The given commission is greater than the gross transaction amount.  Please re-enter."), MsgBoxStyle.Information, TL("Invalid Commission"))
            Return False
        End If

    End Function

End Class
