' Lets the user choose an account and then one of its folios from two parallel arrays supplied by
' the caller. Initialize stores the arrays and fills the account list with each distinct account.
' Selecting an account refills the folio list with the distinct folios found at the same positions
' as that account. OK, Enter or Cancel set the dialog result, and GetValues reads back the two
' combo texts. Each handler sends exceptions that pass the native filter to LogError.
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError

Partial Public Class frmAccountSelect
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Parallel to masAccounts: entry i of each array forms one account/folio pair.
    ''' </summary>
    Private masFolios() As String
    Private masAccounts() As String
    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Select Account and Folio")
        fraDetails.Text = TL("Import Details")
        cmdCancel.Text = TL("&Cancel")
        cmdOk.Text = TL("&OK")
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim sEst As String = String.Empty
        Try
            Me.DialogResult = DialogResult.Cancel
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEst)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sEst, True)
        End Try
    End Sub

    Private Sub cmdDeposit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        Dim sEst As String = String.Empty
        Try
            Me.DialogResult = DialogResult.OK
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEst)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sEst, True)
        End Try
    End Sub

    Private Sub frmCash_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyDown
        Dim sEst As String = String.Empty
        Try
            ' Enter pressed while the form has the key event accepts the dialog just as OK does.
            If e.KeyCode = Keys.Enter Then
                Me.DialogResult = DialogResult.OK
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEst)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sEst, True)
        End Try
    End Sub

    Private Sub cmbAccount_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbAccount.SelectedIndexChanged
        Dim sEst As String = String.Empty
        Try
            Dim sAccount As String
            Dim i As Integer
            sAccount = cmbAccount.Text
            ' The folio list is rebuilt from scratch on each account change, so folios of the
            ' previous account never linger.
            cmbFolio.Items.Clear()

            ' The loop is bounded by masFolios but also indexes masAccounts, so masAccounts must
            ' be at least as long. For example, accounts {A, A, B} and folios {F1, F2, F1} give A
            ' the folios F1 and F2.
            For i = 0 To UBound(masFolios)
                If sAccount = masAccounts(i) Then
                    If Not cmbFolio.Items.Contains(masFolios(i)) Then cmbFolio.Items.Add(masFolios(i))
                End If
            Next

            ' If no folio matches, setting index 0 on an empty list throws, and the exception goes
            ' to the catch filter.
            cmbFolio.SelectedIndex = 0
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEst)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sEst, True)
        End Try
    End Sub

    Public Sub Initialize(ByVal asAccounts() As String, ByVal asFolios() As String)
        Dim sEst As String = String.Empty
        Try
            Dim i As Integer

            masFolios = asFolios
            masAccounts = asAccounts

            cmbAccount.Items.Clear()
            cmbFolio.Items.Clear()

            ' Duplicate accounts are listed once, keeping the order of first appearance.
            For i = 0 To UBound(masAccounts)
                If Not cmbAccount.Items.Contains(masAccounts(i)) Then cmbAccount.Items.Add(masAccounts(i))
            Next

            ' Setting the index raises SelectedIndexChanged, which fills cmbFolio for the first
            ' account, so both arrays must already be assigned.
            cmbAccount.SelectedIndex = 0

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEst)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sEst, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the displayed texts through ByRef, meant to be read once the dialog has closed.
    ''' </summary>
    Public Sub GetValues(ByRef sAccount As String, ByRef sFolio As String)
        Dim sEst As String = String.Empty
        Try
            sAccount = cmbAccount.Text
            sFolio = cmbFolio.Text
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEst)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sEst, False)
        End Try
    End Sub
End Class
