' Shows a modal dialog where the user either continues an existing simulation or starts a new one
' over a chosen start and end date-time. The caller fills the dialog through Initialize, shows it
' (through ShowVB6 from VB6), then reads the choice back through GetValues. Each date picker is
' paired with a time picker, and the two are merged into one value. The time pickers can only be
' edited when intraday was allowed in Initialize. Every method except TranslateForm sends
' exceptions that pass FilterNativeException to LogError.
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError

<ComClass("F8353874-1485-45CE-AA9E-15B2B76AB640", "A9EE5575-3849-4FD5-B412-12A27A4BC0BD")> _
Public Class frmLabModeBegin
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Stored by Initialize so that the CheckedChanged handlers can apply the intraday rule to the
    ''' time pickers again after that call.
    ''' </summary>
    Dim mbAllowIntraday As Boolean
    <System.Obsolete("Only to be called from VB6")> Public Sub ShowVB6()
        Dim sMatch As String = String.Empty
        Try
            ' Native exception details matched by the filter are appended to the logged stack
            ' trace.
            ShowDialog()
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMatch)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMatch, False)
        End Try
    End Sub

    Private Sub Me_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim sMatch As String = String.Empty
        Try
            ' Validation applies only when the user accepts with the new option selected; Cancel
            ' or Continue close without any check.
            If Not DialogResult = Windows.Forms.DialogResult.OK Then Exit Sub
            If Not optNew.Checked Then Exit Sub
            ' Dates and times from separate pickers are merged before they are compared. For
            ' example, a start of 5 Mar 14:00 and an end of 5 Mar 09:00 gives start >= end, so
            ' closing is cancelled and the dialog stays open. Equal values are rejected too.
            If dtSimulationStartDate.Value.Date.Add(dtSimulationStartTime.Value.TimeOfDay) >= dtSimulationEndDate.Value.Date.Add(dtSimulationEndTime.Value.TimeOfDay) Then
                MsgBox(TL("Simulation Start Date must be before Simulation End Date"), MsgBoxStyle.Exclamation, TL("Invalid Settings"))
                e.Cancel = True
            End If
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMatch)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMatch, True)
        End Try
    End Sub

    ''' <summary>
    ''' Must be called before the dialog is shown.
    ''' </summary>
    Public Sub Initialize(ByVal bContinueEnabled As Boolean, ByVal sContinueText As String, ByVal dSimulationStartDate As Date, ByVal dSimulationEndDate As Date, ByVal bAllowIntraday As Boolean)
        Dim sMatch As String = String.Empty
        Try
            lblContinue.Text = sContinueText
            optContinue.Enabled = bContinueEnabled
            mbAllowIntraday = bAllowIntraday

            dtSimulationStartDate.Value = dSimulationStartDate
            ' The same value feeds both the date picker and the time picker; GetValues later takes
            ' only the date part of one and the time of day of the other.
            dtSimulationStartTime.Value = dSimulationStartDate
            dtSimulationEndDate.Value = dSimulationEndDate
            dtSimulationEndTime.Value = dSimulationEndDate

            ' Continue is preselected whenever it is offered; otherwise New is checked, so one
            ' option is always selected.
            If bContinueEnabled Then
                optContinue.Checked = True
            Else
                optNew.Checked = True
            End If

            ' The enable state is set directly here because CheckedChanged fires only when Checked
            ' actually changes value.
            lblSimulationStartDate.Enabled = optNew.Checked
            dtSimulationStartDate.Enabled = optNew.Checked
            dtSimulationStartTime.Enabled = optNew.Checked AndAlso bAllowIntraday

            lblSimulationEndDate.Enabled = optNew.Checked
            dtSimulationEndDate.Enabled = optNew.Checked
            dtSimulationEndTime.Enabled = optNew.Checked AndAlso bAllowIntraday
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMatch)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMatch, False)
        End Try
    End Sub

    ''' <summary>
    ''' Call this after the dialog closes. bCancel is True only for a Cancel result. Each date is
    ''' rebuilt as a date part plus a time of day, so 5 Mar with 14:30 gives 5 Mar 14:30. The dates
    ''' are returned even when Continue is chosen.
    ''' </summary>
    Public Sub GetValues(ByRef bCancel As Boolean, ByRef bContinue As Boolean, ByRef dSimulationStartDate As Date, ByRef dSimulationEndDate As Date)
        Dim sMatch As String = String.Empty
        Try
            bCancel = (DialogResult = Windows.Forms.DialogResult.Cancel)
            bContinue = optContinue.Checked

            dSimulationStartDate = dtSimulationStartDate.Value.Date.Add(dtSimulationStartTime.Value.TimeOfDay)
            dSimulationEndDate = dtSimulationEndDate.Value.Date.Add(dtSimulationEndTime.Value.TimeOfDay)
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMatch)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMatch, False)
        End Try
    End Sub

    ''' <summary>
    ''' The &amp; in each button caption marks its keyboard access letter.
    ''' </summary>
    Protected Overloads Overrides Sub TranslateForm()
        Text = TL("Start Simulator")

        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")
    End Sub

    ''' <summary>
    ''' Both option handlers apply the same rule, keyed on optNew, so either event leaves the
    ''' controls consistent. The time pickers also need the intraday flag.
    ''' </summary>
    Private Sub optNew_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optNew.CheckedChanged
        Dim sMatch As String = String.Empty
        Try
            lblSimulationStartDate.Enabled = optNew.Checked
            dtSimulationStartDate.Enabled = optNew.Checked
            dtSimulationStartTime.Enabled = optNew.Checked AndAlso mbAllowIntraday

            lblSimulationEndDate.Enabled = optNew.Checked
            dtSimulationEndDate.Enabled = optNew.Checked
            dtSimulationEndTime.Enabled = optNew.Checked AndAlso mbAllowIntraday
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMatch)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMatch, True)
        End Try
    End Sub
    ''' <summary>
    ''' Reads optNew rather than optContinue, so this handler gives the same result as
    ''' optNew_CheckedChanged whichever event fires.
    ''' </summary>
    Private Sub optContinue_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optContinue.CheckedChanged
        Dim sMatch As String = String.Empty
        Try
            lblSimulationStartDate.Enabled = optNew.Checked
            dtSimulationStartDate.Enabled = optNew.Checked
            dtSimulationStartTime.Enabled = optNew.Checked AndAlso mbAllowIntraday

            lblSimulationEndDate.Enabled = optNew.Checked
            dtSimulationEndDate.Enabled = optNew.Checked
            dtSimulationEndTime.Enabled = optNew.Checked AndAlso mbAllowIntraday
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMatch)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMatch, True)
        End Try
    End Sub

End Class
