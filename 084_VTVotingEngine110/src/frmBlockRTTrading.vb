' Edits the settings for real-time trading: a start and end time window, a signal-quality switch
' and level, a trend-confirmation switch and level, and a higher-timeframe confirmation switch
' with a timeframe choice and level. The caller first calls Initialize, which stores the values in
' fields and loads them into the controls, then shows the form, and on OK reads the edited values
' back through GetValues. When Initialize gets a delegate, the form works in a locked picking
' mode. Its change handlers force each check box, trackbar and the combo back to the stored
' values. Clicking a control then reports that setting's name and field type through the delegate
' instead of editing it.
Option Strict On
Option Explicit On

''' <summary>
''' The mbBlockReadOnly flag checked in Load and OK is not declared in this class, and
''' InitializeNSComponents and TranslateForm are overrides of members it inherits from frmBase.
''' </summary>
Friend Class frmBlockRTTrading
    Inherits ZenveLor.frmBase
    ''' <summary>
    ''' Nothing means the controls are freely editable. Any other value switches every handler below
    ''' into locked picking mode, where values are pinned and mouse-ups call this delegate.
    ''' </summary>
    Private mdelAddParam As ZenveLor.CStrategyBlockBase.DelegateAddStrategyFinderParameter
    Private msPath As String
    Private msUniqueID As String
    ''' <summary>
    ''' From here through mnTimeframeValue, the fields keep the values passed to Initialize. The
    ''' change handlers use them as the targets that pin the controls in picking mode.
    ''' </summary>
    Private mbTimeControls As Boolean
    Private mnStartHour As Integer
    Private mnStartMinute As Integer
    Private mnEndHour As Integer
    Private mnEndMinute As Integer
    Private mbSignalQuality As Boolean
    Private mnQuality As Integer
    Private mbTrendConfirm As Boolean
    Private mnTrendConfirm As Integer
    ''' <summary>
    ''' Holds the higher-timeframe trend confirmation switch (bHTCTrend in Initialize), and is the
    ''' value chkHTTrednConfirmation is pinned to.
    ''' </summary>
    Private mbTimeframe As Boolean
    ''' <summary>
    ''' One-based timeframe choice as passed in: values of 1 or less pick combo index 0, 2 picks
    ''' index 1, and anything larger picks index 2.
    ''' </summary>
    Private mnTimeFrame As Integer
    ''' <summary>
    ''' Trackbar level for the higher-timeframe confirmation, kept apart from mnTimeFrame, which is
    ''' the combo choice.
    ''' </summary>
    Private mnTimeframeValue As Integer

    Private mbReCompiled As Boolean

    ''' <summary>
    ''' Loads the window icon from the Bitmaps folder under the application path, so a missing or
    ''' unreadable icon file makes construction fail.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        Me.Icon = New Icon(VelnoMex.modAppUtils.AppPath + "\Bitmaps\VelmeVik.ico")

    End Sub

    ''' <summary>
    ''' Left empty because this form needs no extra setup beyond the designer's InitializeComponent.
    ''' </summary>
    Protected Overrides Sub InitializeNSComponents()

    End Sub

    ''' <summary>
    ''' Only the caption goes through the localizer here. The message texts in ValidateInput and the
    ''' Close caption in Load are translated where they are used.
    ''' </summary>
    Protected Overrides Sub TranslateForm()

        Me.Text = ZenveLor.modLocalize.TL("RT Trading")

    End Sub

    ''' <summary>
    ''' Closes with OK only when the four time fields pass ValidateInput. On failure the form stays
    ''' open with DialogResult unset, so the user can correct the entry.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        Dim sNativeStack As String = String.Empty

        Try
            ' In read-only mode the OK button is captioned Close. It returns Cancel without
            ' validating, so the caller should only call GetValues when the result is OK.
            If mbBlockReadOnly Then
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
                Exit Sub
            End If
            If ValidateInput() Then
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            End If
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ' The Catch filter runs before the stack unwinds, so GetExceptionPointers still
            ' describes the failing call. Only exceptions the filter accepts are caught and logged
            ' with the native stack text it produced, and all others propagate. Every handler in
            ' this form repeats this pattern.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Closing a modal form without setting DialogResult yields Cancel, so the caller sees the same
    ''' result as in the read-only OK path.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        Dim sNativeStack As String = String.Empty

        Try
            Me.Close()
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Read-only setup must run at load because Initialize and the read-only flag are set before
    ''' the form is shown. OK becomes the only way out, and defaults can no longer be restored.
    ''' </summary>
    Private Sub frmBlockRTTrading_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim sNativeStack As String = String.Empty

        Try
            If mbBlockReadOnly Then
                cmdOK.Text = ZenveLor.modLocalize.TL("Close")
                cmdCancel.Visible = False
                cmdRestoreDefaults.Enabled = False
            End If
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Keeps the value label above the slider thumb and showing the value divided by 10; for
    ''' example 20 shows as 2. In picking mode, any change is undone by writing mnQuality back.
    ''' Setting Value to the number it already has raises no second ValueChanged, so this does not
    ''' loop.
    ''' </summary>
    Private Sub tbQuality_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbQuality.ValueChanged

        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam IsNot Nothing Then
                'Lock the value
                tbQuality.Value = mnQuality
            End If

            'Update label
            lblQualityValue.Text = (tbQuality.Value / 10).ToString()

            'Position/Move the back label
            Dim nSliderCenter As Integer = CInt(tbQuality.Width / 2.0 + tbQuality.Location.X)
            ' Moves the label's center away from the slider's center by (Value-50) hundredths of
            ' the width minus 25 pixels. For example, with Width 225 at X 10, the center is
            ' CInt(122.5) = 122 (rounded to even). Value 20 gives 122 + (-30*200/100) = 62, and a
            ' 30-pixel label is placed at X 47.
            Dim nNewCenter As Integer = CInt(nSliderCenter + ((tbQuality.Value - 50) * (tbQuality.Width - 25) / 100))
            lblQualityValue.Location = New Point(nNewCenter - CInt(lblQualityValue.Width / 2.0), lblQualityValue.Location.Y)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Same locking, label text and label positioning as the quality slider, pinned to
    ''' mnTrendConfirm.
    ''' </summary>
    Private Sub tbTrend_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbTrend.ValueChanged

        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam IsNot Nothing Then
                'Lock the value
                tbTrend.Value = mnTrendConfirm
            End If

            'Update label
            lblTrendValue.Text = (tbTrend.Value / 10).ToString()

            'Position/Move the back label
            Dim nSliderCenter As Integer = CInt(tbTrend.Width / 2.0 + tbTrend.Location.X)
            Dim nNewCenter As Integer = CInt(nSliderCenter + ((tbTrend.Value - 50) * (tbTrend.Width - 25) / 100))
            lblTrendValue.Location = New Point(nNewCenter - CInt(lblTrendValue.Width / 2.0), lblTrendValue.Location.Y)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Same locking, label text and label positioning as the quality slider, pinned to
    ''' mnTimeframeValue rather than mnTimeFrame.
    ''' </summary>
    Private Sub tbTimeframe_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbTimeframe.ValueChanged

        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam IsNot Nothing Then
                'Lock the value
                tbTimeframe.Value = mnTimeframeValue
            End If

            'Update label
            lblTimeframeValue.Text = (tbTimeframe.Value / 10).ToString()

            'Position/Move the back label
            Dim nSliderCenter As Integer = CInt(tbTimeframe.Width / 2.0 + tbTimeframe.Location.X)
            Dim nNewCenter As Integer = CInt(nSliderCenter + ((tbTimeframe.Value - 50) * (tbTimeframe.Width - 25) / 100))
            lblTimeframeValue.Location = New Point(nNewCenter - CInt(lblTimeframeValue.Width / 2.0), lblTimeframeValue.Location.Y)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Writes fixed defaults into every control. In picking mode, the change handlers put the check
    ''' boxes, trackbars and combo straight back to the stored values, while the four time text
    ''' boxes have no such handler and keep these defaults.
    ''' </summary>
    Private Sub cmdRestoreDefaults_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRestoreDefaults.Click

        Dim sNativeStack As String = String.Empty

        Try
            chkTimeControls.Checked = True
            txtStartHour.Text = "1"
            txtStartMinute.Text = "0"
            txtEndHour.Text = "1"
            txtEndMinute.Text = "0"

            chkSignalQuality.Checked = True
            tbQuality.Value = 20

            chkTrendConfirmation.Checked = True
            tbTrend.Value = 20
            chkHTTrednConfirmation.Checked = True
            cmbTimeframe.SelectedIndex = 0
            tbTimeframe.Value = 15

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Only active in picking mode. Whatever the click did, the box is reset to the stored value,
    ''' and the reset's own CheckedChanged finds nothing left to change.
    ''' </summary>
    Private Sub chkTimeControls_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkTimeControls.CheckedChanged

        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub

            chkTimeControls.Checked = mbTimeControls
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Pins the signal-quality box to mbSignalQuality in picking mode, in the same way as the
    ''' time-controls box.
    ''' </summary>
    Private Sub chkSignalQuality_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSignalQuality.CheckedChanged

        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub

            chkSignalQuality.Checked = mbSignalQuality
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Pins the trend-confirmation box to mbTrendConfirm in picking mode, in the same way as the
    ''' time-controls box.
    ''' </summary>
    Private Sub chkTrendConfirmation_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkTrendConfirmation.CheckedChanged

        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub

            chkTrendConfirmation.Checked = mbTrendConfirm
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Pins the higher-timeframe box to mbTimeframe in picking mode.
    ''' </summary>
    Private Sub chkHTTrednConfirmation_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkHTTrednConfirmation.CheckedChanged

        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub

            chkHTTrednConfirmation.Checked = mbTimeframe
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' In picking mode, a mouse-up reports this setting to the delegate as a Boolean named Time
    ''' Controls. The first two array slots are passed as Nothing and the remaining arguments as
    ''' False and zeros, the same as in every other mouse-up handler here.
    ''' </summary>
    Private Sub chkTimeControls_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles chkTimeControls.MouseUp

        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then
                Exit Sub
            End If

            ' Add the time controls
            mdelAddParam(New String() {Nothing, Nothing, "Time Controls"}, ZenveLor.enuFieldType.enuFieldTypeBoolean, False, 0, 0, 0)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Reports Start Hour as a Long field. The text boxes use the Long type, as does the timeframe
    ''' combo.
    ''' </summary>
    Private Sub txtStartHour_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtStartHour.MouseUp

        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub

            ' Add the start hour.
            mdelAddParam(New String() {Nothing, Nothing, "Start Hour"}, ZenveLor.enuFieldType.enuFieldTypeLong, False, 0, 0, 0)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Reports Start Minute as a Long field in picking mode.
    ''' </summary>
    Private Sub txtStartMinute_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtStartMinute.MouseUp

        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub

            ' Add the start minute.
            mdelAddParam(New String() {Nothing, Nothing, "Start Minute"}, ZenveLor.enuFieldType.enuFieldTypeLong, False, 0, 0, 0)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Reports End Hour as a Long field in picking mode.
    ''' </summary>
    Private Sub txtEndHour_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtEndHour.MouseUp

        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub

            ' Add the End hour.
            mdelAddParam(New String() {Nothing, Nothing, "End Hour"}, ZenveLor.enuFieldType.enuFieldTypeLong, False, 0, 0, 0)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Reports End Minute as a Long field in picking mode.
    ''' </summary>
    Private Sub txtEndMinute_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtEndMinute.MouseUp

        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub

            ' Add the End minute.
            mdelAddParam(New String() {Nothing, Nothing, "End Minute"}, ZenveLor.enuFieldType.enuFieldTypeLong, False, 0, 0, 0)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Reports the signal-quality switch as a Boolean field.
    ''' </summary>
    Private Sub chkSignalQuality_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles chkSignalQuality.MouseUp

        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub

            ' Add the signal quality checkbox.
            mdelAddParam(New String() {Nothing, Nothing, "Signal Quality"}, ZenveLor.enuFieldType.enuFieldTypeBoolean, False, 0, 0, 0)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' The quality slider is reported as a Single field, matching the label, which shows its
    ''' integer value divided by 10.
    ''' </summary>
    Private Sub tbQuality_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tbQuality.MouseUp

        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub

            ' Add the quality value trackbar.
            mdelAddParam(New String() {Nothing, Nothing, "Signal Quality Value"}, ZenveLor.enuFieldType.enuFieldTypeSingle, False, 0, 0, 0)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Reports the trend-confirmation switch as a Boolean field.
    ''' </summary>
    Private Sub chkTrendConfirmation_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles chkTrendConfirmation.MouseUp

        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub

            ' Add the trend confirmation checkbox.
            mdelAddParam(New String() {Nothing, Nothing, "Trend Confirmation"}, ZenveLor.enuFieldType.enuFieldTypeBoolean, False, 0, 0, 0)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Reports the trend slider as a Single field, like the quality slider.
    ''' </summary>
    Private Sub tbTrend_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tbTrend.MouseUp

        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub

            ' Add the trend confirmation trackbar.
            mdelAddParam(New String() {Nothing, Nothing, "Trend Confirmation Value"}, ZenveLor.enuFieldType.enuFieldTypeSingle, False, 0, 0, 0)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Reports the higher-timeframe switch as a Boolean field.
    ''' </summary>
    Private Sub chkHTTrednConfirmation_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles chkHTTrednConfirmation.MouseUp

        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub

            ' Add the higher timeframe trend confirmation checkbox.
            mdelAddParam(New String() {Nothing, Nothing, "Higher Timeframe Trend Confirmation"}, ZenveLor.enuFieldType.enuFieldTypeBoolean, False, 0, 0, 0)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' The timeframe combo is reported as a Long field, matching the one-based number GetValues
    ''' returns for it.
    ''' </summary>
    Private Sub cmbTimeframe_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmbTimeframe.MouseUp

        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub

            ' Add the timeframe value combobox.
            mdelAddParam(New String() {Nothing, Nothing, "Timeframe"}, ZenveLor.enuFieldType.enuFieldTypeLong, False, 0, 0, 0)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' In picking mode, forces the index back to the stored choice using the same clamping as
    ''' Initialize. For example, mnTimeFrame 0 gives index 0, 2 gives index 1, and 7 gives Min(6, 2)
    ''' = 2.
    ''' </summary>
    Private Sub cmbTimeframe_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbTimeframe.SelectedIndexChanged

        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub

            'Lock the value
            cmbTimeframe.SelectedIndex = Math.Min(Math.Max(mnTimeFrame - 1, 0), 2)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Reports the higher-timeframe slider as a Single field.
    ''' </summary>
    Private Sub tbTimeframe_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tbTimeframe.MouseUp

        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub

            ' Add the Higher Timeframe Trend Confirmation Value trackbar.
            mdelAddParam(New String() {Nothing, Nothing, "Higher Timeframe Trend Confirmation Value"}, ZenveLor.enuFieldType.enuFieldTypeSingle, False, 0, 0, 0)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Must be called before the form is shown. A non-Nothing delegate puts the form in picking
    ''' mode, and the two string arguments are only stored.
    ''' </summary>
    Public Sub Initialize(ByVal sPath As String, _
                          ByVal sUniqueID As String, _
                          ByVal bTimeControls As Boolean, _
                          ByVal nStartHour As Integer, _
                          ByVal nStartMinute As Integer, _
                          ByVal nEndHour As Integer, _
                          ByVal nEndMinute As Integer, _
                          ByVal bSignalQuality As Boolean, _
                          ByVal nQualityValue As Integer, _
                          ByVal bTrendConfirmation As Boolean, _
                          ByVal nTrendValue As Integer, _
                          ByVal bHTCTrend As Boolean, _
                          ByVal nTimeFrame As Integer, _
                          ByVal nHTCTrendValue As Integer, _
                          ByVal delAddParam As ZenveLor.CStrategyBlockBase.DelegateAddStrategyFinderParameter)

        ' The delegate and all the fields are set before any control is written. In picking mode
        ' the change handlers fire during the loading below, and they pin each control to these
        ' fields, so the order keeps the passed values from being replaced by zeros or False.
        mdelAddParam = delAddParam
        msPath = sPath
        msUniqueID = sUniqueID
        mbTimeControls = bTimeControls
        mnStartHour = nStartHour
        mnStartMinute = nStartMinute
        mnEndHour = nEndHour
        mnEndMinute = nEndMinute
        mbSignalQuality = bSignalQuality
        mnQuality = nQualityValue
        mbTrendConfirm = bTrendConfirmation
        mnTrendConfirm = nTrendValue
        mbTimeframe = bHTCTrend
        mnTimeFrame = nTimeFrame
        mnTimeframeValue = nHTCTrendValue

        ' The hand cursor marks each pickable control only in picking mode.
        If mdelAddParam IsNot Nothing Then
            chkTimeControls.Cursor = Cursors.Hand
            txtStartHour.Cursor = Cursors.Hand
            txtStartMinute.Cursor = Cursors.Hand
            txtEndHour.Cursor = Cursors.Hand
            txtEndMinute.Cursor = Cursors.Hand
            chkSignalQuality.Cursor = Cursors.Hand
            tbQuality.Cursor = Cursors.Hand
            chkTrendConfirmation.Cursor = Cursors.Hand
            tbTrend.Cursor = Cursors.Hand
            chkHTTrednConfirmation.Cursor = Cursors.Hand
            cmbTimeframe.Cursor = Cursors.Hand
            tbTimeframe.Cursor = Cursors.Hand
        End If

        ' Set any given values.
        chkTimeControls.Checked = bTimeControls
        txtStartHour.Text = nStartHour.ToString
        txtStartMinute.Text = nStartMinute.ToString
        txtEndHour.Text = nEndHour.ToString
        txtEndMinute.Text = nEndMinute.ToString
        chkSignalQuality.Checked = bSignalQuality
        tbQuality.Value = nQualityValue
        chkTrendConfirmation.Checked = bTrendConfirmation
        tbTrend.Value = nTrendValue
        chkHTTrednConfirmation.Checked = bHTCTrend
        ' Maps the one-based timeframe onto the three combo entries. Out-of-range numbers are
        ' clamped rather than rejected, so 0 loads as index 0 and 5 loads as index 2.
        If nTimeFrame <= 1 Then
            cmbTimeframe.SelectedIndex = 0
        ElseIf nTimeFrame = 2 Then
            cmbTimeframe.SelectedIndex = 1
        Else
            cmbTimeframe.SelectedIndex = 2
        End If
        ' The trackbar Value setters here throw if a passed value is outside the slider's range
        ' set on the control.
        tbTimeframe.Value = nHTCTrendValue

    End Sub

    ''' <summary>
    ''' Reads the controls back without checking them. It should follow an OK result, because only
    ''' that path has passed ValidateInput.
    ''' </summary>
    Public Sub GetValues(ByRef bTimeControls As Boolean, _
                         ByRef nStartHour As Integer, _
                         ByRef nStartMinute As Integer, _
                         ByRef nEndHour As Integer, _
                         ByRef nEndMinute As Integer, _
                         ByRef bSignalQuality As Boolean, _
                         ByRef nQualityValue As Integer, _
                         ByRef bTrendConfirmation As Boolean, _
                         ByRef nTrendValue As Integer, _
                         ByRef bHTCTrend As Boolean, _
                         ByRef nTimeFrame As Integer, _
                         ByRef nHTCTrendValue As Integer)

        bTimeControls = chkTimeControls.Checked
        ' CInt rounds numeric text, so "7.6" comes back as 8. Non-numeric text would throw here,
        ' which the OK path rules out through ValidateInput.
        nStartHour = CInt(txtStartHour.Text)
        nStartMinute = CInt(txtStartMinute.Text)
        nEndHour = CInt(txtEndHour.Text)
        nEndMinute = CInt(txtEndMinute.Text)
        bSignalQuality = chkSignalQuality.Checked
        nQualityValue = tbQuality.Value
        bTrendConfirmation = chkTrendConfirmation.Checked
        nTrendValue = tbTrend.Value
        bHTCTrend = chkHTTrednConfirmation.Checked
        ' Converts the zero-based combo index back to the one-based timeframe. A timeframe loaded
        ' as 5 therefore returns as 3.
        nTimeFrame = cmbTimeframe.SelectedIndex + 1
        nHTCTrendValue = tbTimeframe.Value

    End Sub

    ''' <summary>
    ''' Checks the four time fields in order and stops at the first bad one, showing its message.
    ''' The check boxes, sliders and combo need no check because their controls limit the values.
    ''' </summary>
    Private Function ValidateInput() As Boolean

        ' OrElse keeps CInt from running on non-numeric text. Because the text is rounded before
        ' the range test, "23.4" passes as 23 while "23.6" becomes 24 and is rejected.
        If Not IsNumeric(txtStartHour.Text) OrElse CInt(txtStartHour.Text) < 0 OrElse CInt(txtStartHour.Text) > 23 Then
            MsgBox(ZenveLor.modLocalize.TL("The Start Hour needs to be a numeric value between 0 and 23!"), MsgBoxStyle.Exclamation, ZenveLor.modLocalize.TL("Invalid Start Hour"))
            Return False
        End If

        If Not IsNumeric(txtStartMinute.Text) OrElse CInt(txtStartMinute.Text) < 0 OrElse CInt(txtStartMinute.Text) > 59 Then
            MsgBox(ZenveLor.modLocalize.TL("The Start Minute needs to be a numeric value between 0 and 59!"), MsgBoxStyle.Exclamation, ZenveLor.modLocalize.TL("Invalid Start Minute"))
            Return False
        End If

        If Not IsNumeric(txtEndHour.Text) OrElse CInt(txtEndHour.Text) < 0 OrElse CInt(txtEndHour.Text) > 23 Then
            MsgBox(ZenveLor.modLocalize.TL("The End Hour needs to be a numeric value between 0 and 23!"), MsgBoxStyle.Exclamation, ZenveLor.modLocalize.TL("Invalid End Hour"))
            Return False
        End If

        If Not IsNumeric(txtEndMinute.Text) OrElse CInt(txtEndMinute.Text) < 0 OrElse CInt(txtEndMinute.Text) > 59 Then
            MsgBox(ZenveLor.modLocalize.TL("The End Minute needs to be a numeric value between 0 and 59!"), MsgBoxStyle.Exclamation, ZenveLor.modLocalize.TL("Invalid End Minute"))
            Return False
        End If

        ' Reached only when every hour is within 0 to 23 and every minute within 0 to 59. No rule
        ' relates the start time to the end time.
        Return True

    End Function

End Class
