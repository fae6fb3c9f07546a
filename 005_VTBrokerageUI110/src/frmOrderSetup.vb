' Runs a modal dialog that places a new order or edits an existing one, and returns the result
' through the order object. Initialize fills the four combo boxes from arrays it gets from the
' order support object and keeps those arrays in fields, so each combo's SelectedIndex maps back
' to an enum value or route string. GetValues later reads the selections back through the same
' arrays, so Initialize must run first. The OK button and the Enter key both run ValidateInput and
' set DialogResult to OK only when it passes. Changing the order type enables, disables and clears
' the price boxes.
Imports ZenveLor
Imports VelnoMex

Public Class frmOrderSetup
    Inherits frmBase

    ''' <summary>
    ''' Set from the bEdit argument of Initialize; it picks between loading the given order and
    ''' applying defaults, and it sets the window title.
    ''' </summary>
    Private mbEditing As Boolean
    ''' <summary>
    ''' When set, ValidateInput skips the confirmation prompt for a future order date.
    ''' </summary>
    Private mbNotification As Boolean
    ''' <summary>
    ''' When set, the date box is hidden, date validation is skipped and GetValues stamps the order
    ''' with the current time.
    ''' </summary>
    Private mbVirtualBroker As Boolean

    ''' <summary>
    ''' Parallel to the combo items: element i is the value behind item i of cmbOrder,
    ''' cmbOrderRoutes, cmbType or cmbTime, because Initialize adds the items in array order.
    ''' </summary>
    Private manOrderActions() As ZenveLor.IOrder.enuOrderAction
    Private masOrderRoutes() As String
    Private manOrderTypes() As ZenveLor.IOrder.enuOrderType
    Private manOrderTIFs() As ZenveLor.IOrder.enuTimeInForce

    ''' <summary>
    ''' Every visible caption passes through TL, so the labels show in the current language.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        fraDetails.Text = TL("Order Details")
        lblSymbol.Text = TL("Symbol:")
        lblDateTime.Text = TL("Date:")
        lblOrder.Text = TL("Order Action:")
        lblRoute.Text = TL("Order Route:")
        lblType.Text = TL("Order Type:")
        lblStop.Text = TL("Stop Price:")
        lblLimitPrice.Text = TL("Limit Price:")
        lblTime.Text = TL("Time in Force:")
        lblQuantity.Text = TL("Quantity:")

        cmdCancel.Text = TL("&Cancel")
        cmdOk.Text = TL("&OK")
    End Sub

    ''' <summary>
    ''' Setting DialogResult on a modal form closes it, so when validation fails the dialog stays
    ''' open after the message box.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click


        Dim sStackTrace As String = String.Empty

        Try

            If ValidateInput() Then
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, True)
        End Try

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        Dim sStackTrace As String = String.Empty

        Try

            ' Cancel is set explicitly before Close so the caller sees Cancel and skips GetValues.
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.Close()

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, True)
        End Try

    End Sub

    ''' <summary>
    ''' Pressing Enter goes through the same validation path as the OK button; other keys are
    ''' ignored.
    ''' </summary>
    Private Sub frmAccountSetup_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown


        Dim sStackTrace As String = String.Empty

        Try

            Select Case e.KeyCode

                Case Keys.Enter

                    If ValidateInput() Then
                        Me.DialogResult = System.Windows.Forms.DialogResult.OK
                    End If

            End Select

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, True)
        End Try

    End Sub

    Private Sub cmbType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbType.SelectedIndexChanged

        Dim sStackTrace As String = String.Empty

        Try

            ' The selected index is mapped through manOrderTypes because the combo only holds
            ' display strings.
            Select Case manOrderTypes(cmbType.SelectedIndex)

                ' A limit order needs only a limit price. For example, switching from a
                ' stop-market order to a limit order clears the stop price that was typed.
                Case ZenveLor.IOrder.enuOrderType.enuLimit
                    txtLimitPrice.Enabled = True
                    txtStopPrice.Text = ""
                    txtStopPrice.Enabled = False

                ' These types take no price, so both boxes are emptied and locked. Their old text
                ' then cannot reach GetValues or the validation.
                Case ZenveLor.IOrder.enuOrderType.enuMarket, ZenveLor.IOrder.enuOrderType.enuCancelAll, ZenveLor.IOrder.enuOrderType.enuCancelReplace, ZenveLor.IOrder.enuOrderType.enuMarketToLimit

                    txtLimitPrice.Text = ""
                    txtLimitPrice.Enabled = False
                    txtStopPrice.Text = ""
                    txtStopPrice.Enabled = False

                ' Stop-limit keeps whatever is already typed in both boxes.
                Case ZenveLor.IOrder.enuOrderType.enuStopLimit
                    txtLimitPrice.Enabled = True
                    txtStopPrice.Enabled = True

                Case ZenveLor.IOrder.enuOrderType.enuStopMarket
                    txtLimitPrice.Text = ""
                    txtLimitPrice.Enabled = False
                    txtStopPrice.Enabled = True

                ' Types not listed above leave both price boxes exactly as they were.
                Case Else
                    'Do nothing here...

            End Select

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, True)
        End Try

    End Sub

    Private Sub Numeric_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtLimitPrice.KeyPress, txtQuantity.KeyPress, txtStopPrice.KeyPress


        Dim sStackTrace As String = String.Empty

        Try

            ' Only digits, control characters such as Backspace, and punctuation such as '.', ','
            ' and '-' get through. Letters, spaces and '+' are swallowed. Pasted text bypasses
            ' this handler, so ValidateInput still checks the values.
            If Not (Char.IsDigit(e.KeyChar) Or Char.IsControl(e.KeyChar) Or Char.IsPunctuation(e.KeyChar)) Then
                e.Handled = True
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, True)
        End Try

    End Sub

    Public Sub Initialize(ByVal oOrder As IOrder, ByVal oOrderSupport As IOrderSupport, ByVal bEdit As Boolean, ByVal bNotification As Boolean, ByVal bVirtualBroker As Boolean)


        Dim sStackTrace As String = String.Empty

        Try

            'Load the order types here
            Dim aobjSympolOrderTypes() As ZenveLor.IOrder.enuOrderType
            ' Order types are always requested for the stock symbol type, whatever symbol the
            ' order has.
            oOrderSupport.GetOrderTypes(ZenveLor.enuSymbolType.enuSymbolTypeStock, aobjSympolOrderTypes)

            Dim b As Boolean
            ' Actions, routes and time-in-force values are taken from the market order type's
            ' support and are then offered for every order type.
            oOrderSupport.GetOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeStock, ZenveLor.IOrder.enuOrderType.enuMarket, manOrderActions, masOrderRoutes, manOrderTIFs, b)
            Dim i As Integer
            Dim nIndex As Integer
            ' Sizes the array to hold every type, compacts the kept types to the front with
            ' nIndex, then trims it. For example, [Market, Limit, MarketToLimit, Stop] gives
            ' nIndex 3 and [Market, Limit, Stop]. If nothing is kept, ReDim to -1 leaves an empty
            ' array.
            ReDim Preserve manOrderTypes(aobjSympolOrderTypes.Length - 1)
            For i = 0 To aobjSympolOrderTypes.Length - 1
                If aobjSympolOrderTypes(i) <> ZenveLor.IOrder.enuOrderType.enuMarketToLimit Then
                    manOrderTypes(nIndex) = aobjSympolOrderTypes(i)
                    nIndex += 1
                End If
            Next i
            ReDim Preserve manOrderTypes(nIndex - 1)

            ' Each combo is filled in array order so that its indexes line up with the matching
            ' field array.
            cmbOrder.Items.Clear()
            For i = 0 To manOrderActions.Length - 1
                cmbOrder.Items.Add(COrderUtils.OrderActionToString(manOrderActions(i)))
            Next i

            cmbOrderRoutes.Items.Clear()
            For i = 0 To masOrderRoutes.Length - 1
                cmbOrderRoutes.Items.Add(masOrderRoutes(i))
            Next i

            cmbType.Items.Clear()
            For i = 0 To manOrderTypes.Length - 1
                cmbType.Items.Add(COrderUtils.OrderTypeToString(manOrderTypes(i)))
            Next i

            cmbTime.Items.Clear()
            For i = 0 To manOrderTIFs.Length - 1
                cmbTime.Items.Add(COrderUtils.OrderTIFToString(manOrderTIFs(i)))
            Next i

            mbEditing = bEdit
            mbNotification = bNotification
            mbVirtualBroker = bVirtualBroker

            ' A virtual broker order has no editable date, so the row is hidden and the form is
            ' shortened to 280.
            lblDateTime.Visible = Not mbVirtualBroker
            txtDateTime.Visible = Not mbVirtualBroker

            If mbVirtualBroker Then
                Me.Height = 280
            End If

            If mbEditing Then

                With oOrder

                    txtSymbol.Text = .Symbol
                    txtQuantity.Text = .Quantity
                    cmbOrder.SelectedItem = COrderUtils.OrderActionToString(.OrderAction)
                    cmbOrderRoutes.SelectedItem = oOrder.Route
                    ' Setting the type raises SelectedIndexChanged, which may clear the price
                    ' boxes. It therefore runs before the prices are filled in below, so the
                    ' loaded prices survive.
                    cmbType.SelectedItem = COrderUtils.OrderTypeToString(.OrderType)

                    If COrderUtils.IsLimitOrder(.OrderType) Then
                        ' Prices are shown with two decimals; for example, 12.5 shows as "12.50".
                        txtLimitPrice.Text = FormatNumber(.LimitPrice, 2)
                    End If

                    If COrderUtils.IsStopOrder(.OrderType) Then
                        txtStopPrice.Text = FormatNumber(.StopPrice, 2)
                    End If

                    cmbTime.SelectedItem = COrderUtils.OrderTIFToString(.TimeInForce)

                    Dim sDisplayFormat As String = System.Globalization.DateTimeFormatInfo.CurrentInfo.FullDateTimePattern()

                    'Add milliseconds to display
                    sDisplayFormat = System.Text.RegularExpressions.Regex.Replace(sDisplayFormat, "(:ss|:s)", "$1.fff")

                    txtDateTime.Text = .OrderDate.ToString(sDisplayFormat)

                End With

                ' The symbol cannot be changed on an existing order.
                txtSymbol.Enabled = False

            Else

                ' New orders default to the first action, the support's default route, a market
                ' order and a day order. When any of these is missing, IndexOf returns -1, which
                ' leaves that combo unselected, and ValidateInput then asks for a selection.
                cmbOrder.SelectedIndex = 0
                cmbOrderRoutes.SelectedIndex = System.Array.IndexOf(masOrderRoutes, oOrderSupport.DefaultRoute)
                cmbType.SelectedIndex = System.Array.IndexOf(manOrderTypes, ZenveLor.IOrder.enuOrderType.enuMarket)
                cmbTime.SelectedIndex = System.Array.IndexOf(manOrderTIFs, ZenveLor.IOrder.enuTimeInForce.enuDay)

            End If

            ' The whole title, "Edit Open Order" or "Place Open Order", is passed to TL as one
            ' string.
            Me.Text = TL(CStr(IIf(mbEditing, "Edit", "Place")) & " Open Order")

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try

    End Sub

    ''' <summary>
    ''' Copies the controls into the existing order object's properties. It relies on ValidateInput
    ''' having passed, because the conversions and array lookups below assume valid text and
    ''' selected indexes.
    ''' </summary>
    Public Sub GetValues(ByRef oOrder As IOrder)

        Dim sStackTrace As String = String.Empty

        Try

            oOrder.Symbol = txtSymbol.Text.ToUpper

            If Not mbVirtualBroker Then
                ' The typed date text is converted on assignment; ValidateInput has already
                ' checked it with IsDate.
                oOrder.OrderDate = txtDateTime.Text
            Else
                ' Virtual broker orders take the moment GetValues runs as their date.
                oOrder.OrderDate = Now
            End If

            oOrder.Quantity = CSng(txtQuantity.Text)
            oOrder.OrderAction = manOrderActions(cmbOrder.SelectedIndex)
            oOrder.Route = masOrderRoutes(cmbOrderRoutes.SelectedIndex)
            oOrder.OrderType = manOrderTypes(cmbType.SelectedIndex)

            ' Prices that do not apply to the chosen type are written as 0 rather than left at
            ' their old values.
            If COrderUtils.IsLimitOrder(oOrder.OrderType) Then
                oOrder.LimitPrice = CDbl(txtLimitPrice.Text)
            Else
                oOrder.LimitPrice = 0
            End If

            If COrderUtils.IsStopOrder(oOrder.OrderType) Then
                oOrder.StopPrice = CDbl(txtStopPrice.Text)
            Else
                oOrder.StopPrice = 0
            End If

            oOrder.TimeInForce = manOrderTIFs(cmbTime.SelectedIndex)

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try

    End Sub

    ''' <summary>
    ''' Checks the fields in a fixed order: symbol, date, selections, stop price, limit price,
    ''' quantity and then the future-date prompt. It stops at the first failure, shows one message
    ''' and returns False. dtNow is captured once, so the future-date comparison uses the time
    ''' validation began.
    ''' </summary>
    Private Function ValidateInput() As Boolean
        Dim cSpace As Char = " "c
        Dim dtNow As DateTime = Now

        ' Empty text and spaces-only text get separate messages. Trim(cSpace) removes only spaces,
        ' so a symbol made of tabs passes.
        If txtSymbol.Text.Length = 0 Then
            MsgBox(TL("You must enter a symbol.  Please re-enter."), MsgBoxStyle.Information, TL("Invalid Symbol"))
            Return False
        ElseIf txtSymbol.Text.Trim(cSpace).Length = 0 Then
            MsgBox(TL("Your symbol must not only contain empty spaces.  Please re-enter."), MsgBoxStyle.Information, TL("Invalid Symbol"))
            Return False
        End If

        If Not mbVirtualBroker Then

            If txtDateTime.Text.Length = 0 OrElse txtDateTime.Text.Trim(cSpace).Length = 0 Then
                MsgBox(TL("You must enter a date/time.  Please re-enter."), MsgBoxStyle.Information, TL("Invalid Date/Time"))
                Return False
            End If

        End If

        If Not mbVirtualBroker Then

            ' OrElse short-circuits, so CDate only runs on text IsDate accepted. Dates before 1
            ' January 1970 are rejected.
            If Not IsDate(txtDateTime.Text) OrElse CDate(txtDateTime.Text) < #1/1/1970# Then
                MsgBox(TL("The date/time is not in the correct format or is invalid.  Please re-enter."), MsgBoxStyle.Information, TL("Invalid Date/Time"))
                Return False
            End If

        End If

        ' This check also guards the array lookups below and in GetValues against an index of -1.
        If cmbOrder.SelectedIndex < 0 OrElse cmbOrderRoutes.SelectedIndex < 0 OrElse cmbType.SelectedIndex < 0 OrElse cmbTime.SelectedIndex < 0 Then
            MsgBox(TL("You must select an order action, route, type and time in force.  Please re-select."), MsgBoxStyle.Information, TL("Invalid Order"))
            Return False
        End If

        Dim eOrderType As ZenveLor.IOrder.enuOrderType

        eOrderType = manOrderTypes(cmbType.SelectedIndex)

        ' Price checks apply only to the types COrderUtils classes as stop or limit. Stop-limit
        ' passes both checks. A price of 0 passes, while -1 fails.
        If COrderUtils.IsStopOrder(eOrderType) Then

            If txtStopPrice.Text.Length = 0 OrElse txtStopPrice.Text.Trim(cSpace).Length = 0 Then
                MsgBox(TL("You must enter a valid stop price.  Please re-enter."), MsgBoxStyle.Information, TL("Invalid Stop Price"))
                Return False
            ElseIf Not IsNumeric(txtStopPrice.Text) OrElse CDbl(txtStopPrice.Text) < 0 Then
                MsgBox(TL("The stop price must be a positive numeric value.  Please re-enter."), MsgBoxStyle.Information, TL("Invalid Stop Price"))
                Return False
            End If

        End If

        If COrderUtils.IsLimitOrder(eOrderType) Then

            If txtLimitPrice.Text.Length = 0 OrElse txtLimitPrice.Text.Trim(cSpace).Length = 0 Then
                MsgBox(TL("You must enter valid limit price to save an order.  Please re-enter."), MsgBoxStyle.Information, TL("Invalid Limit Price"))
                Return False
            ElseIf Not IsNumeric(txtLimitPrice.Text) OrElse CDbl(txtLimitPrice.Text) < 0 Then
                MsgBox(TL("The limit price must be a positive numeric value.  Please re-enter."), MsgBoxStyle.Information, TL("Invalid Limit Price"))
                Return False
            End If

        End If

        If txtQuantity.Text.Length = 0 OrElse txtQuantity.Text.Trim(cSpace).Length = 0 Then
            MsgBox(TL("You must enter a quantity.  Please re-enter."), MsgBoxStyle.Information, TL("Invalid Quantity"))
            Return False
        ElseIf Not IsNumeric(txtQuantity.Text) OrElse CSng(txtQuantity.Text) <= 0 Then
            MsgBox(TL("The order quantity must be a positive numeric value.  Please re-enter."), MsgBoxStyle.Information, TL("Invalid Quantity"))
            Return False
        ElseIf Not mbNotification AndAlso Not mbVirtualBroker AndAlso Not CDate(txtDateTime.Text) <= dtNow Then
            If MsgBox(TL("You are entering an order with a date into the future.  Are you sure?"), MsgBoxStyle.YesNo, TL("Future Date")) <> MsgBoxResult.Yes Then Return False
        End If

        Return True

    End Function

End Class
