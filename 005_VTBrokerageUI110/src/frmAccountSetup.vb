' Drives a modal dialog that adds a new brokerage account or edits an existing one. The caller
' first calls Initialize with the known account names and numbers, an optional account and a
' virtual-broker flag. The OK button or the Enter key runs ValidateInput and sets DialogResult to
' OK only when every check passes. The caller then calls GetValues to copy the fields into an
' account object. The mbEditing flag set by Initialize is shared state: it skips the name checks
' during validation and stops GetValues from resetting cash, equity and buying power.
Option Strict On
Option Explicit On

Imports ZenveLor
Imports SyvaNo

Public Class frmAccountSetup
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' masAccountNames holds the existing names, which ValidateInput compares against to reject a
    ''' duplicate when adding an account.
    ''' </summary>
    Private masAccountNames() As String, masAccountNums() As String
    ''' <summary>
    ''' Becomes True only when Initialize receives an existing account, and switches the dialog into
    ''' edit behaviour.
    ''' </summary>
    Private mbEditing As Boolean

    Protected Overrides Sub TranslateForm()
        Me.fraAccountDetails.Text = TL("Account Details")
        Me.fraType.Text = TL("Type")
        Me.fraAccountInfo.Text = TL("Account Information")
        Me.lblAccountName.Text = TL("Account Name:")
        Me.lblAccountNumber.Text = TL("Account Number:")
        Me.optAccountTypeTaxable.Text = TL("Taxable")
        Me.optAccountTypeTaxDef.Text = TL("Tax-Deferred")
        Me.optAccountTypePaper.Text = TL("Paper")
        Me.lblOpenBalance.Text = TL("Opening Balance:")
        Me.lblMaxMargin.Text = TL("Max Margin:")
        Me.lblMargin.Text = TL("%")
        Me.chkManualCheck.Text = TL("Require Order Confirmation")
        Me.ctlCommissions.TranslateForm()
        Me.cmdCancel.Text = TL("&Cancel")
        Me.cmdOk.Text = TL("&OK")

    End Sub

    ''' <summary>
    ''' Places ctlCommissions exactly over the lblctlCommissions placeholder by copying its parent,
    ''' anchor, size, location, dock and tab index, so the control takes the label's spot in the
    ''' layout.
    ''' </summary>
    Protected Overrides Sub InitializeNSComponents()
        With ctlCommissions
            .Parent = Me.lblctlCommissions.Parent
            .Name = "ctlCommissions"
            .Anchor = Me.lblctlCommissions.Anchor
            .Size = Me.lblctlCommissions.Size
            .Location = Me.lblctlCommissions.Location
            .Dock = Me.lblctlCommissions.Dock
            .TabIndex = lblctlCommissions.TabIndex
        End With
    End Sub

    ''' <summary>
    ''' Setting DialogResult on a modally shown form closes it, so a failed validation leaves the
    ''' dialog open for the user to correct the input.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        Const sROUTINE_NAME As String = "cmdOK_Click"
        Dim sNativeStack As String = String.Empty
        Try

            If ValidateInput() Then
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
            End If

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Const sROUTINE_NAME As String = "cmdCancel_Click"
        Dim sNativeStack As String = String.Empty
        Try

            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.Close()

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Pressing Enter here follows the same validate-then-close path as the OK button.
    ''' </summary>
    Private Sub frmAccountSetup_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Const sROUTINE_NAME As String = "frmAccountSetup_KeyDown"
        Dim sNativeStack As String = String.Empty
        Try

            If e.KeyCode = Windows.Forms.Keys.Enter Then
                If ValidateInput() Then
                    Me.DialogResult = System.Windows.Forms.DialogResult.OK
                End If
            End If

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    Private Sub Numeric_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtMaxMargin.KeyPress, txtOpeningBalance.KeyPress
        Const sROUTINE_NAME As String = "Numeric_KeyPress"
        Dim sNativeStack As String = String.Empty
        Try

            ' Lets through only digits, control keys such as Backspace, and punctuation.
            ' Punctuation also admits marks like '-' or '/', so the text can still be non-numeric,
            ' and the IsNumeric and range checks in ValidateInput are still needed.
            If Not (Char.IsDigit(e.KeyChar) Or Char.IsControl(e.KeyChar) Or Char.IsPunctuation(e.KeyChar)) Then
                e.Handled = True
            End If

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' When bVirtualBroker is True, the account number, the confirmation checkbox, the Taxable and
    ''' Tax-Deferred options and the commissions area are disabled, leaving Paper as the only tax
    ''' type the user can pick.
    ''' </summary>
    Public Sub Initialize(ByVal asAccountNames() As String, ByVal asAccountNums() As String, ByVal oAccount As ZenveLor.IAccount, ByVal bVirtualBroker As Boolean)
        Const sROUTINE_NAME As String = "Initialize"
        Dim sNativeStack As String = String.Empty

        Try

            masAccountNames = asAccountNames
            masAccountNums = asAccountNums

            'Disable some controls if new user.
            txtAccountNumber.Enabled = Not bVirtualBroker
            chkManualCheck.Enabled = Not bVirtualBroker
            optAccountTypeTaxable.Enabled = Not bVirtualBroker
            optAccountTypeTaxDef.Enabled = Not bVirtualBroker
            lblctlCommissions.Enabled = Not bVirtualBroker
            fraCommissions.Enabled = Not bVirtualBroker

            ' Nothing means add mode: the fields keep their designer defaults and mbEditing stays
            ' False.
            If Not oAccount Is Nothing Then
                'Set the values
                mbEditing = True
                With oAccount
                    txtAccountName.Text = .AccountName
                    txtAccountNumber.Text = .AccountNumber
                    txtOpeningBalance.Text = CStr(.OpeningBalance)
                    ' Margin is stored as a fraction and shown as a percent, so 0.5 is displayed
                    ' as 50. GetValues divides by 100 to reverse this.
                    txtMaxMargin.Text = CStr(.Margin * 100)

                    Select Case .TaxType
                        Case ZenveLor.IAccount.enuTaxType.enuTaxable
                            optAccountTypeTaxable.Checked = True
                        Case ZenveLor.IAccount.enuTaxType.enuTaxDeferred
                            optAccountTypeTaxDef.Checked = True
                        Case ZenveLor.IAccount.enuTaxType.enuPaper
                            optAccountTypePaper.Checked = True
                    End Select

                    chkManualCheck.Checked = .RequireNotificationConfirmation

                    ctlCommissions.Initialize(.Commissions)

                    ' Name and opening balance are locked when editing, which matches
                    ' ValidateInput skipping the uniqueness check in edit mode.
                    txtAccountName.Enabled = False
                    txtOpeningBalance.Enabled = False

                End With
            End If

            ' The English title "Edit Account" or "Add Account" is built first and then translated
            ' as a whole.
            Me.Text = ZenveLor.modLocalize.TL(CStr(IIf(mbEditing, "Edit", "Add")) & " Account")

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Meant to run after ValidateInput has succeeded, because the CDbl conversions below expect
    ''' numeric text.
    ''' </summary>
    Public Sub GetValues(ByVal oAccount As ZenveLor.IAccount)
        Const sROUTINE_NAME As String = "GetValues"
        Dim sNativeStack As String = String.Empty
        Dim oCommissions As ZenveLor.ICommissions

        Try

            With oAccount
                .AccountName = txtAccountName.Text
                .AccountNumber = txtAccountNumber.Text
                .OpeningBalance = CDbl(txtOpeningBalance.Text)

                ' These are independent Ifs. If no option is checked, the account's existing
                ' TaxType is left unchanged.
                If optAccountTypeTaxable.Checked Then
                    .TaxType = ZenveLor.IAccount.enuTaxType.enuTaxable
                End If

                If optAccountTypeTaxDef.Checked Then
                    .TaxType = ZenveLor.IAccount.enuTaxType.enuTaxDeferred
                End If

                If optAccountTypePaper.Checked Then
                    .TaxType = ZenveLor.IAccount.enuTaxType.enuPaper
                End If

                .RequireNotificationConfirmation = chkManualCheck.Checked
                ctlCommissions.GetValues(oCommissions)
                ' The commissions read from the control are applied through the account's own
                ' Commissions object, not by replacing it.
                .Commissions.SetCommissions(oCommissions)

                ' AccountType is always set to cash, whatever margin is entered.
                .AccountType = ZenveLor.IAccount.enuAccountType.enuCash
                .Margin = CDbl(txtMaxMargin.Text) / 100

                ' A new account starts with cash and equity equal to the opening balance, and
                ' buying power is equity divided by margin. For example, a balance of 10000 with a
                ' margin of 50 gives 0.5 and a buying power of 20000. Validation keeps the margin
                ' between 1 and 100, so the divisor ranges from 0.01 to 1 and is never zero. When
                ' editing, these running figures are left untouched.
                If Not mbEditing Then
                    .CurrentCash = .OpeningBalance
                    .CurrentEquity = .CurrentCash
                    .CurrentBP = .CurrentEquity / .Margin
                End If
            End With

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the checks in order and stops at the first failure, showing a message for it. The order
    ''' is: name, then uniqueness and reserved text (add mode only), then opening balance, then
    ''' margin, then commissions.
    ''' </summary>
    Private Function ValidateInput() As Boolean
        Const cEMPTY As Char = CChar(" ")
        Dim sAccount As String, nIndex As Integer

        ' Check the account name   
        sAccount = txtAccountName.Text
        If sAccount.Length = 0 Then
            MsgBox(ZenveLor.modLocalize.TL("You must enter an account name to save a new account.  Please re-enter."), MsgBoxStyle.Information, ZenveLor.modLocalize.TL("Invalid Account Name"))
            Return False
        ElseIf sAccount.Trim(New Char() {cEMPTY}).Length = 0 Then
            MsgBox(ZenveLor.modLocalize.TL("Your account name must not only contain empty spaces.  Please re-enter."), MsgBoxStyle.Information, ZenveLor.modLocalize.TL("Invalid Account Name"))
            Return False
        End If

        If Not mbEditing Then
            If Not (masAccountNames Is Nothing) Then
                For nIndex = 0 To masAccountNames.Length - 1
                    ' CompareMethod.Text makes the comparison case-insensitive, so "Main" clashes
                    ' with an existing "main".
                    If StrComp(masAccountNames(nIndex), sAccount, CompareMethod.Text) = 0 Then
                        MsgBox(ZenveLor.modLocalize.TL("Your account name is already in use, the name you enter must be unique.  Please re-enter."), MsgBoxStyle.Information, ZenveLor.modLocalize.TL("Invalid Account Name"))
                        Return False
                    End If
                Next nIndex
            End If

            If " (Lab Mode)".Length > 0 Then
                ' A name containing " (Lab Mode)" in any letter case is rejected when adding. The
                ' reserved text is passed to TL as the %1 argument of the message.
                If InStr(sAccount, " (Lab Mode)", CompareMethod.Text) > 0 Then
                    MsgBox(ZenveLor.modLocalize.TL("'%1' is a reserved string, you cannot use it as part of the account name.  Please re-enter.", " (Lab Mode)"), MsgBoxStyle.Information, ZenveLor.modLocalize.TL("Invalid Account Name"))
                    Return False
                End If
            End If
        End If

        ' Check the opening balance
        If Not IsNumeric(txtOpeningBalance.Text) OrElse CSng(txtOpeningBalance.Text) < 0 Then
            ' Reached for non-numeric text or a value below zero. A balance of exactly 0 passes.
            MsgBox(ZenveLor.modLocalize.TL("The opening balance must be a positive numeric value."), MsgBoxStyle.Information, ZenveLor.modLocalize.TL("Invalid Opening Balance"))
            Return False
        End If

        ' Check the max margin
        If IsNumeric(txtMaxMargin.Text) Then
            ' The accepted range is 1 to 100 inclusive: 0.5 fails and 100 passes. Both
            ' out-of-range and non-numeric text jump to the shared Invalid_Margin message.
            If CSng(txtMaxMargin.Text) < 1 OrElse CSng(txtMaxMargin.Text) > 100 Then GoTo Invalid_Margin
        Else
            GoTo Invalid_Margin
        End If


        ' A failed commissions check returns False without any message from this method.
        If Not ctlCommissions.Validate Then
            Return False
        End If

        Return True

' Reached only through the GoTo statements above, because every other path has already returned.
Invalid_Margin:
        MsgBox(ZenveLor.modLocalize.TL("The maximum margin value must be numeric value between 1 and 100."), MsgBoxStyle.Information, ZenveLor.modLocalize.TL("Invalid Max Margin"))
        Return False
    End Function

End Class
