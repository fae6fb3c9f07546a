' A dialog for entering or editing one cash transaction (deposit, withdrawal or fee) on an
' account. Initialize fills the controls from a passed transaction or from defaults, and stores
' the opening-balance flag and open date that ValidateInput later checks against. So Initialize
' must run before the user can press OK. OK closes the dialog only when ValidateInput passes.
' GetValues copies the control contents back into the caller's transaction structure, so it
' belongs after an OK result. Each handler passes exceptions that clear the native-exception
' filter to the shared logger.
Option Strict On
Option Explicit On

Imports ZenveLor

Public Class frmCash
    Inherits ZenveLor.frmBase

#Region " Local Variables "
    Private Const cFormName As String = "frmCash"
    ''' <summary>
    ''' Amount set by Initialize, either the edited transaction's amount or half the current cash;
    ''' unchecking optFee puts this value back into txtAmount.
    ''' </summary>
    Private mdAmount As Double
    ''' <summary>
    ''' Date the account was opened. It is the earliest allowed date for ordinary transactions and
    ''' the latest allowed date for an opening balance.
    ''' </summary>
    Private mdOpenDate As Date
    ''' <summary>
    ''' Chooses which of the two date rules ValidateInput applies.
    ''' </summary>
    Private mbOpeningBalance As Boolean
#End Region

    ''' <summary>
    ''' Routes every visible caption through TL so the dialog shows localized text.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Cash Transaction")
        fraType.Text = TL("Transaction Type")
        fraDetails.Text = TL("Transaction Details")
        lblAmount.Text = TL("Amount:")
        lblDate.Text = TL("Date:")
        lblMemo.Text = TL("Memo:")
        cmdCancel.Text = TL("&Cancel")
        cmdOk.Text = TL("&OK")
    End Sub

#Region " Form and Control Events "

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Const cProcName As String = cFormName & "|form_load"
        Dim sNativeStack As String = ""

        Try
            ' Setting DialogResult on a modally shown form closes it with that result.
            Me.DialogResult = DialogResult.Cancel

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ' The filter decides whether to catch and also fills sNativeStack, which is appended
            ' to the managed stack trace in the log.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)

        End Try
    End Sub

    Private Sub cmdDeposit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        Const cProcName As String = cFormName & "|form_load"
        Dim sNativeStack As String = ""

        Try
            'Let calling function get values if valid input
            If ValidateInput() Then
                ' When validation fails the form stays open; ValidateInput has already told the
                ' user why.
                Me.DialogResult = DialogResult.OK
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)

        End Try
    End Sub

    Private Sub frmCash_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Const cProcName As String = cFormName & "|form_keydown"
        Dim sNativeStack As String = ""

        Try
            ' Pressing Enter closes the dialog with an OK result.
            If e.KeyCode = Keys.Enter Then
                Me.DialogResult = DialogResult.OK
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)

        End Try
    End Sub

    Private Sub optFee_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optFee.CheckedChanged
        Const cProcName As String = cFormName & "|options_click"
        Dim sNativeStack As String = ""

        Try
            'this moves the amount up or down to show
            'the $25.00 fee
            If optFee.Checked = True Then
                txtAmount.Text = CStr(25)
            Else
                txtAmount.Text = CStr(mdAmount)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)

        End Try
    End Sub

    Private Sub Numeric_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtAmount.KeyPress
        Const cProcName As String = cFormName & "|numeric_keypress"
        Dim sNativeStack As String = ""

        Try
            'allow only numeric, control and punctuation
            If Not (Char.IsDigit(e.KeyChar) = True Or Char.IsControl(e.KeyChar) = True Or Char.IsPunctuation(e.KeyChar) = True) Then
                e.Handled = True
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)

        End Try

    End Sub

#End Region

#Region " Public Functions "

    Public Sub Initialize(ByVal tTransaction As ZenveLor.IAccount.TypeAccountTransaction, ByVal dCurrentCash As Double, ByVal bEdit As Boolean, ByVal bOpeningBalance As Boolean, ByVal dOpenDate As Date)
        Const cProcName As String = cFormName & "|initialize_values"
        Dim sNativeStack As String = ""

        Try
            mbOpeningBalance = bOpeningBalance
            mdOpenDate = dOpenDate
            'if in edit mode, use the transaction values passed in
            If bEdit Then
                ' An opening balance is always a deposit, so the type frame is locked.
                If bOpeningBalance Then
                    optDeposit.Checked = True
                    fraType.Enabled = False
                Else
                    ' Checking optFee here raises its CheckedChanged handler, which writes 25 into
                    ' txtAmount. The amount is assigned below, after these lines, so the stored
                    ' value replaces that 25.
                    optDeposit.Checked = (tTransaction.nTransType = ZenveLor.IAccount.enuTransactionType.enuDeposit)
                    optWithdrawal.Checked = (tTransaction.nTransType = ZenveLor.IAccount.enuTransactionType.enuWithdrawal)
                    optFee.Checked = (tTransaction.nTransType = ZenveLor.IAccount.enuTransactionType.enuFee)
                End If

                mdAmount = tTransaction.dAmount
                txtAmount.Text = CStr(mdAmount)
                txtDate.Text = CStr(tTransaction.dTransDate)
                txtMemo.Text = tTransaction.sMemo
            Else
                'if no trans passed, default values
                mdAmount = System.Math.Round(System.Math.Abs(dCurrentCash * 0.5), 2)
                optDeposit.Checked = True
                txtAmount.Text = CStr(mdAmount)
                ' The current time is the default date, which sits exactly on the "not in the
                ' future" limit.
                txtDate.Text = CStr(Now)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Sub

    ''' <summary>
    ''' Writes back through ByRef, so the caller's variable receives the values. CDbl and CDate
    ''' assume the text has passed ValidateInput. If a conversion throws, the catch logs it, and
    ''' fields assigned before the failure keep their new values.
    ''' </summary>
    Public Sub GetValues(ByRef tTransaction As ZenveLor.IAccount.TypeAccountTransaction)
        Const cProcName As String = cFormName & "|get_values"
        Dim sNativeStack As String = ""

        Try

            tTransaction.dAmount = CDbl(txtAmount.Text)

            ' The first checked option wins; if none is checked, nTransType keeps the value passed
            ' in.
            Select Case True
                Case optDeposit.Checked
                    tTransaction.nTransType = ZenveLor.IAccount.enuTransactionType.enuDeposit
                Case optWithdrawal.Checked
                    tTransaction.nTransType = ZenveLor.IAccount.enuTransactionType.enuWithdrawal
                Case optFee.Checked
                    tTransaction.nTransType = ZenveLor.IAccount.enuTransactionType.enuFee
            End Select

            tTransaction.dTransDate = CDate(txtDate.Text)

            tTransaction.sMemo = txtMemo.Text

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Sub

#End Region

#Region " Private Functions "

    ''' <summary>
    ''' Checks run in order and stop at the first failure, which shows a localized message and
    ''' returns False.
    ''' </summary>
    Private Function ValidateInput() As Boolean
        Const cBlank As Char = " "c
        ' Now is read once so both date comparisons use the same instant.
        Dim cvDateTime As Date = Now

        ValidateInput = False


        ' Only spaces are trimmed, so text made only of tabs passes this check but fails the
        ' numeric check next.
        If txtAmount.Text.Length = 0 OrElse txtAmount.Text.Trim(New Char() {cBlank}).Length = 0 Then
            MsgBox(ZenveLor.modLocalize.TL("You must enter an amount for this cash transaction.  Please re-enter."), MsgBoxStyle.Information, ZenveLor.modLocalize.TL("Invalid Amount"))
            Return False
        End If

        ' OrElse keeps CSng from running on non-numeric text. Zero and negative amounts such as
        ' "-5" are rejected.
        If Not IsNumeric(txtAmount.Text) OrElse CSng(txtAmount.Text) <= 0 Then
            MsgBox(ZenveLor.modLocalize.TL("The cash transaction amount must be a positive numeric value."), MsgBoxStyle.Information, ZenveLor.modLocalize.TL("Invalid Amount"))
            Return False
        End If

        If txtDate.Text.Length = 0 OrElse txtDate.Text.Trim(New Char() {cBlank}).Length = 0 Then
            MsgBox(ZenveLor.modLocalize.TL("You must enter a date/time.  Please re-enter."), MsgBoxStyle.Information, ZenveLor.modLocalize.TL("Invalid Date/Time"))
            Return False
        End If

        ' Confirming the text is a date first means the CDate calls below cannot throw.
        If Not IsDate(txtDate.Text) Then
            MsgBox(ZenveLor.modLocalize.TL("The date/time is not in the correct format.  Please re-enter."), MsgBoxStyle.Information, ZenveLor.modLocalize.TL("Invalid Date/Time"))
            Return False
        End If

        If mbOpeningBalance Then
            ' An opening balance may not be later than the open date or later than now; equal
            ' values are accepted. For example, a date one day after mdOpenDate is rejected, while
            ' mdOpenDate itself passes.
            If CDate(txtDate.Text) > mdOpenDate Or CDate(txtDate.Text) > cvDateTime Then
                MsgBox(ZenveLor.modLocalize.TL("The opening balance must be the first transaction on the account.  Please re-enter."), MsgBoxStyle.Information, ZenveLor.modLocalize.TL("Invalid Opening Balance Date"))
                Return False
            End If
        Else
            ' Ordinary transactions must fall between mdOpenDate and now, with both ends included.
            If CDate(txtDate.Text) > cvDateTime Or CDate(txtDate.Text) < mdOpenDate Then
                MsgBox(ZenveLor.modLocalize.TL("You cannot enter cash transactions into the future or prior to the opening balance.  Please re-enter."), MsgBoxStyle.Information, ZenveLor.modLocalize.TL("Invalid Transaction Date"))
                Return False
            End If
        End If

        Return True
    End Function

#End Region

End Class
