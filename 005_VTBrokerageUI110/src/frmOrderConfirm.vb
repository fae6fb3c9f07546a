' Shows a modal confirmation dialog that records the fill date and fill price for an order. The
' caller first calls Initialize to show the symbol and prefill the date, then shows the form. The
' Confirm button and the Enter key both run ValidateInput and set DialogResult to OK only when it
' passes, while Cancel returns DialogResult Cancel. After an OK result, the caller reads the
' parsed values back through GetValues, which relies on that validation having already succeeded.
Imports ZenveLor.modOTError

Public Class frmOrderConfirm
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Overrides the base form's translation hook and passes every caption and tooltip through TL,
    ''' so each visible string can be localized.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Me.Text = ZenveLor.modLocalize.TL("Confirm Order")

        Me.fraConfirmDetails.Text = ZenveLor.modLocalize.TL("Confirm Order Details")
        Me.lblSymbol.Text = ZenveLor.modLocalize.TL("Symbol:")
        Me.lblFillDate.Text = ZenveLor.modLocalize.TL("Fill Date:")

        Me.lblFill.Text = ZenveLor.modLocalize.TL("Fill Price:")
        Me.cmdCancel.Text = ZenveLor.modLocalize.TL("&Cancel")
        Me.cmdConfirm.Text = ZenveLor.modLocalize.TL("&Confirm")

        Me.ttMain.SetToolTip(Me.txtDate, ZenveLor.modLocalize.TL("Date of fill for the order."))
        Me.ttMain.SetToolTip(Me.txtFillPrice, ZenveLor.modLocalize.TL("Fill price of the order."))
        Me.ttMain.SetToolTip(Me.cmdCancel, ZenveLor.modLocalize.TL("Cancel order confirmation."))
        Me.ttMain.SetToolTip(Me.cmdConfirm, ZenveLor.modLocalize.TL("Confirm order was filled."))

    End Sub

    Private Sub cmdConfirm_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdConfirm.Click
        Dim sStackTrace As String = String.Empty
        Try
            If ValidateInput() Then
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim sStackTrace As String = String.Empty
        Try
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.Close()

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Gives the Enter key the same behaviour as the Confirm button. The dialog accepts only if the
    ''' same validation passes.
    ''' </summary>
    Private Sub frmOrderConfirm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Dim sStackTrace As String = String.Empty
        Try
            If e.KeyCode = Keys.Enter Then
                If ValidateInput() Then
                    Me.DialogResult = System.Windows.Forms.DialogResult.OK
                End If
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Filters keystrokes in the fill price box by dropping any character that is not a digit,
    ''' control key or punctuation. Backspace still works, and '.', ',' and '-' get through, so text
    ''' such as "-3" or "1..2" can still reach ValidateInput.
    ''' </summary>
    Private Sub Numeric_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtFillPrice.KeyPress
        Dim sStackTrace As String = String.Empty
        Try
            If Not (Char.IsDigit(e.KeyChar) Or Char.IsControl(e.KeyChar) Or Char.IsPunctuation(e.KeyChar)) Then
                e.Handled = True
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Date.ToString formats the date in the current culture. This lets IsDate and CDate read it
    ''' back the same way unless the user edits it.
    ''' </summary>
    Public Sub Initialize(ByVal sSymbol As String, ByVal dOrderDate As Date)
        Dim sStackTrace As String = String.Empty
        Try
            Me.lblConfirmSymbol.Text = sSymbol
            Me.txtDate.Text = dOrderDate.ToString
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try

    End Sub

    ''' <summary>
    ''' Both arguments are ByRef outputs. Call this only after the dialog returned OK, because CDate
    ''' and CDbl throw on text that ValidateInput would have rejected.
    ''' </summary>
    Public Sub GetValues(ByRef dOrderDate As Date, ByRef dFillPrice As Double)
        Dim sStackTrace As String = String.Empty
        Try
            dOrderDate = CDate(Me.txtDate.Text)
            dFillPrice = CDbl(Me.txtFillPrice.Text)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Checks run in order and stop at the first failure, showing a message and returning False: an
    ''' empty or blank date, an unparseable date, an empty or blank price, then a non-numeric or
    ''' negative price.
    ''' </summary>
    Private Function ValidateInput() As Boolean
        Const ccDefaultDate As Char = " "c
        Const ccDefaultStopPrice As Char = " "c
        Dim dNow As Date = Now()

        ' Trim removes only spaces, so a date box holding just spaces counts as empty.
        If Me.txtDate.Text.Length = 0 OrElse Me.txtDate.Text.Trim(ccDefaultDate).Length = 0 Then
            MsgBox(ZenveLor.modLocalize.TL("You must enter a date/time.  Please re-enter."), MsgBoxStyle.Information, ZenveLor.modLocalize.TL("Invalid Date/Time"))
            Return False
        End If

        If Not IsDate(Me.txtDate.Text) Then
            MsgBox(ZenveLor.modLocalize.TL("The date/time is not in the correct format.  Please re-enter."), MsgBoxStyle.Information, ZenveLor.modLocalize.TL("Invalid Date/Time"))
            Return False
        End If

        If Me.txtFillPrice.Text.Length = 0 OrElse Me.txtFillPrice.Text.Trim(ccDefaultStopPrice).Length = 0 Then
            MsgBox(ZenveLor.modLocalize.TL("You must enter a valid stop price.  Please re-enter."), MsgBoxStyle.Information, ZenveLor.modLocalize.TL("Invalid Stop Price"))
            Return False
        End If

        ' OrElse ensures CDbl runs only on text that IsNumeric accepted. For example, "12.5"
        ' passes and "abc" stops at IsNumeric. "-3" is numeric, but it fails the < 0 test. "0" is
        ' accepted.
        If Not IsNumeric(Me.txtFillPrice.Text) OrElse CDbl(Me.txtFillPrice.Text) < 0 Then
            MsgBox(ZenveLor.modLocalize.TL("The stop price must be a positive numeric value.  Please re-enter."), MsgBoxStyle.Information, ZenveLor.modLocalize.TL("Invalid Stop Price"))
            Return False
        End If

        Return True
    End Function

End Class
