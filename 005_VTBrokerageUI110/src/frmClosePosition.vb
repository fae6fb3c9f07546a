' Runs a dialog that collects the exit date, exit price and memo for closing a position. The
' caller passes the position to Initialize to prefill the fields and record its entry date, then
' shows the form. OK closes the dialog only after ValidateInput accepts the fields, and GetValues
' then copies the parsed values back onto a position. Every handler routes exceptions through
' FilterNativeException and LogError.
Imports ZenveLor

Public Class frmClosePosition
    Inherits frmBase

    ''' <summary>
    ''' Set by Initialize and read by ValidateInput as the earliest allowed exit date.
    ''' </summary>
    Private mdEntryDate As Date

    Protected Overrides Sub TranslateForm()
        ' Set the caption.
        Me.Text = TL("Close Position")

        ' Set the bounding frames.
        Me.fraPositionDetails.Text = TL("Position Details")

        ' Set the control texts.
        lblExitDate.Text = TL("Exit Date:")
        lblExitPrice.Text = TL("Exit Price:")
        lblMemo.Text = TL("Memo:")
        cmdCancel.Text = TL("&Cancel")
        cmdSave.Text = TL("&OK")
    End Sub


    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim m_Name As String = String.Empty

        Try
            ' ShowDialog returns Cancel, so the caller can tell the edits were discarded.
            Me.DialogResult = DialogResult.Cancel
            Me.Close()

        Catch excep As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), m_Name)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & m_Name, True)
        End Try

    End Sub

    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        Dim m_Name As String = String.Empty

        Try
            ' When validation fails, ValidateInput has already shown a message, and the form stays
            ' open for correction.
            If ValidateInput() Then
                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If

        Catch excep As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), m_Name)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & m_Name, True)
        End Try

    End Sub

    Private Sub Numeric_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtExitPrice.KeyPress
        Dim m_Name As String = String.Empty

        Try
            ' Lets through digits, control keys such as Backspace, and punctuation such as '.' or
            ' '-'; letters are dropped. Pasted text is not filtered, so ValidateInput still checks
            ' the price.
            If Not (Char.IsDigit(e.KeyChar) Or Char.IsControl(e.KeyChar) Or Char.IsPunctuation(e.KeyChar)) Then
                e.Handled = True
            End If

        Catch excep As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), m_Name)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & m_Name, True)
        End Try
    End Sub

    Public Sub Initialize(ByVal oPosition As IPosition, ByVal dCurrentDate As Date)
        Dim m_Name As String = String.Empty

        Try
            mdEntryDate = oPosition.EntryDate
            txtExitDate.Text = dCurrentDate.ToString
            ' Prefills the last price rounded to two decimals, so 12.3456 shows as 12.35.
            txtExitPrice.Text = FormatNumber(oPosition.LastPrice, 2)
            txtMemo.Text = oPosition.Memo

        Catch excep As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), m_Name)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & m_Name, False)
        End Try

    End Sub

    ''' <summary>
    ''' CDate and CDbl throw on unparsable text, so this relies on ValidateInput having accepted the
    ''' fields. The position's members are changed in place.
    ''' </summary>
    Public Sub GetValues(ByRef oPosition As IPosition)
        Dim m_Name As String = String.Empty

        Try
            oPosition.ExitDate = CDate(txtExitDate.Text)
            oPosition.ExitPrice = CDbl(txtExitPrice.Text)
            oPosition.Memo = txtMemo.Text

        Catch excep As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), m_Name)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & m_Name, False)
        End Try

    End Sub


    Private Function ValidateInput() As Boolean
        ' Now is read once, so the future-date test uses a single instant.
        Dim dDateTime As Date = Now()

        If IsDate(txtExitDate.Text) = False Then
            MsgBox(TL("The given entry date is invalid.  Please re-enter."), MsgBoxStyle.Information, TL("Invalid Exit Date"))
            Return False
        ElseIf CDate(txtExitDate.Text).CompareTo(mdEntryDate) < 0 Then
            MsgBox(TL("The exit date must occur after the entry date.  Please re-enter."), MsgBoxStyle.Information, TL("Invalid Entry\Exit Dates"))
            Return False
        ElseIf CDate(txtExitDate.Text).CompareTo(dDateTime) > 0 Then
            MsgBox(TL("The exit date cannot be in the future.  Please re-enter."), MsgBoxStyle.Information, TL("Invalid Exit Date"))
            Return False
        ElseIf IsNumeric(txtExitPrice.Text) = False OrElse CSng(txtExitPrice.Text) <= 0 Then
            MsgBox(TL("The given exit price is invalid.  Please re-enter."), MsgBoxStyle.Information, TL("Invalid Exit Price"))
            Return False
        End If

        Return True

    End Function

End Class
