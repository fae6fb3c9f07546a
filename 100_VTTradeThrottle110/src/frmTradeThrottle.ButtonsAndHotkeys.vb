' Turns this form's hotkeys, sliders, checkboxes, labels and buttons into changes of throttle
' settings, and usually raises OnUpdateTradeThrottlePotential so listeners recompute the throttle
' potential. Most handlers do nothing until mbInitialized is set, and many call ValidateUI before
' raising the event. Hotkeys move the three trackbars through Single accumulators
' (mfCurrentSlider*), so fractional steps add up across presses. A priority order is kept as a
' string of letters in msPriority: a label click picks a letter into msSelectedSignal, and
' cmdUp/cmdDown swap that letter and its panel with a neighbour. A timer asks the trade plan
' manager to refresh the throttle, guarded against re-entry by mbBusy.
Option Strict On
Option Explicit On

Imports ZenveLor
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports ZenveLor.DevTypeEnum
Imports ZenveLor.modStatus
Imports VelnoMex.modUtilityMain

Partial Public Class frmTradeThrottle
    Inherits VelnoMex.frmThrottleBase

    ''' <summary>
    ''' KeyDown hotkeys. Z and X are swallowed, C/B/N/M apply or reset values, and T/G, Y/H and U/J
    ''' step the long/short ratio, total allocation and choke sliders down/up by one fiftieth of the
    ''' slider's Maximum. The step is added to the Single accumulator and only then rounded with
    ''' CInt and clamped into Minimum..Maximum. Example: Maximum 10 gives a step of 0.2, so five
    ''' presses from 0 move the accumulator to 1.0 while the slider shows 0, 0, 1, 1, 1 along the
    ''' way. The accumulator itself is not clamped.
    ''' </summary>
    Private Sub ThrottleEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim sStack As String = String.Empty
        Try

            ' Keys pressed before initialization finishes are ignored, because the sliders and
            ' accumulators may not be set up yet.
            If mbInitialized = False Then Exit Sub

            Select Case e.KeyData

                Case Keys.Z
                    Exit Sub

                Case Keys.X
                    Exit Sub

                Case Keys.C
                    ' Reuses the choke mouse-up handler with Nothing for sender and e, so the
                    ' current choke value is applied as if the user had released the slider.
                    trkChoke_MouseUp(Nothing, Nothing)

                Case Keys.B
                    ' Checking chkAny fires ctlSettingsChanged through CheckedChanged. Zeroing
                    ' trkLSRatio fires it again through ValueChanged if the value changes.
                    ' mfCurrentSliderLS is not reset here.
                    If chkAny.Checked = False Then chkAny.Checked = True
                    trkLSRatio.Value = 0

                Case Keys.N
                    ' Resetting the accumulator with the slider makes later Y/H steps start from 0
                    ' rather than from the old value.
                    trkTotalAllocation.Value = 0
                    mfCurrentSliderTotal = 0

                Case Keys.M
                    ' The choke is zeroed, applied through SetChoke, and its accumulator cleared
                    ' before the mouse-up handler runs, so all three agree at 0.
                    trkChoke.Value = 0
                    SetChoke()
                    mfCurrentSliderChoke = 0
                    trkChoke_MouseUp(Nothing, Nothing)

                Case Keys.T
                    ' Example: Maximum 100 gives a step of 2.0. An accumulator of 7 becomes 5 and
                    ' the slider shows 5. At 1 it becomes -1, and the slider is clamped to
                    ' Minimum.
                    mfCurrentSliderLS -= CSng(trkLSRatio.Maximum / 50.0)
                    trkLSRatio.Value = System.Math.Max(System.Math.Min(CInt(mfCurrentSliderLS), trkLSRatio.Maximum), trkLSRatio.Minimum)

                Case Keys.G
                    ' Leaving "any" mode restarts the accumulator at 0, so the first G press after
                    ' it lands on one step above 0 regardless of earlier presses.
                    If chkAny.Checked = True Then
                        chkAny.Checked = False
                        mfCurrentSliderLS = 0
                    End If
                    mfCurrentSliderLS += CSng(trkLSRatio.Maximum / 50.0)
                    trkLSRatio.Value = System.Math.Max(System.Math.Min(CInt(mfCurrentSliderLS), trkLSRatio.Maximum), trkLSRatio.Minimum)

                Case Keys.Y
                    ' Same step-and-clamp scheme for total allocation. No event is raised here
                    ' beyond whatever the trackbar's own handlers do.
                    mfCurrentSliderTotal -= CSng(trkTotalAllocation.Maximum / 50.0)
                    trkTotalAllocation.Value = System.Math.Max(System.Math.Min(CInt(mfCurrentSliderTotal), trkTotalAllocation.Maximum), trkTotalAllocation.Minimum)

                Case Keys.H
                    mfCurrentSliderTotal += CSng(trkTotalAllocation.Maximum / 50.0)
                    trkTotalAllocation.Value = System.Math.Max(System.Math.Min(CInt(mfCurrentSliderTotal), trkTotalAllocation.Maximum), trkTotalAllocation.Minimum)

                Case Keys.U
                    ' Setting Value in code raises no MouseUp, so the handler is called explicitly
                    ' to apply the new choke. J below does the same upward.
                    mfCurrentSliderChoke -= CSng(trkChoke.Maximum / 50.0)
                    trkChoke.Value = System.Math.Max(System.Math.Min(CInt(mfCurrentSliderChoke), trkChoke.Maximum), trkChoke.Minimum)
                    trkChoke_MouseUp(Nothing, Nothing)

                Case Keys.J
                    mfCurrentSliderChoke += CSng(trkChoke.Maximum / 50.0)
                    trkChoke.Value = System.Math.Max(System.Math.Min(CInt(mfCurrentSliderChoke), trkChoke.Maximum), trkChoke.Minimum)
                    trkChoke_MouseUp(Nothing, Nothing)

                Case Else

            End Select

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Key edits in these controls only validate. The recalculation happens later, when the text
    ''' boxes lose focus (ctlSettingsChanged) or the spinner is clicked (nudBPperTrade_MouseUp).
    ''' </summary>
    Private Sub txt_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles _
        txtInBars.KeyUp, txtGroupSignals.KeyUp, nudBPperTrade.KeyUp
        Dim sStack As String = String.Empty

        Try
            Dim bNumeric As Boolean
            Dim sErr As String = ""

            If mbInitialized = False Then Exit Sub

            ' Only the two text boxes and the NumericUpDown raise this handler, so any sender that
            ' is not a TextBox is cast to NumericUpDown. An empty field skips validation while the
            ' user is still typing.
            If TypeOf (sender) Is TextBox Then
                If DirectCast(sender, TextBox).Text.Length = 0 Then Exit Sub
            Else
                If DirectCast(sender, NumericUpDown).Text.Length = 0 Then Exit Sub
                bNumeric = True
            End If

            ' Only the Boolean result is used here. sErr is not shown or logged by this handler.
            If ValidateUI(sErr) = False Then Exit Sub

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Shared handler for settings that feed the throttle potential. Text boxes are wired on Leave
    ''' rather than on every key, so a typed value triggers one recalculation when the user leaves
    ''' the field.
    ''' </summary>
    Private Sub ctlSettingsChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
        trkLSRatio.ValueChanged, chkAny.CheckedChanged, _
        chkNewSignal.CheckedChanged, chkFormingSignal.CheckedChanged, _
        chkReinforcingSignal.CheckedChanged, chkInSignal.CheckedChanged, chkPattern.CheckedChanged, _
        chkRequireSignal.CheckedChanged, chkRequirePattern.CheckedChanged, _
        txtInBars.Leave, chkGroupConf.CheckedChanged, txtGroupSignals.Leave, _
        cmbTradeplan.SelectedIndexChanged
        Dim sStack As String = String.Empty

        Try
            Dim sErr As String = ""

            If mbInitialized = False Then Exit Sub

            If ValidateUI(sErr) = False Then Exit Sub

            ' Refresh repaints synchronously, so the changed checkbox and the form show the new
            ' state before listeners of the event start their possibly slow recalculation.
            If TypeOf sender Is CheckBox Then
                DirectCast(sender, CheckBox).Refresh()
            End If
            Me.Refresh()

            ' False asks for the normal buying-power availability. True is used only by
            ' cmdUseAvailableBP_Click.
            RaiseEvent OnUpdateTradeThrottlePotential(False)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Spinner arrow clicks end in MouseUp, and that is where the recalculation is raised for the
    ''' BP per trade value. Typing into it only validates through txt_KeyUp.
    ''' </summary>
    Private Sub nudBPperTrade_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
        nudBPperTrade.MouseUp
        Dim sStack As String = String.Empty

        Try
            Dim sErr As String = ""

            If mbInitialized = False Then Exit Sub

            If ValidateUI(sErr) = False Then Exit Sub

            RaiseEvent OnUpdateTradeThrottlePotential(False)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sStack, True)
        End Try
    End Sub

#Region "New Up/Down Code"
    Private Sub ctl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblNew.Click, _
        lblForming.Click, lblInSignal.Click, lblPatterns.Click, _
        lblBars.Click, lblReinforcing.Click
        Dim sStack As String = String.Empty

        Try
            lblNew.BackColor = Control.DefaultBackColor
            lblForming.BackColor = Control.DefaultBackColor
            lblInSignal.BackColor = Control.DefaultBackColor
            lblBars.BackColor = Control.DefaultBackColor
            lblReinforcing.BackColor = Control.DefaultBackColor
            lblPatterns.BackColor = Control.DefaultBackColor
            DirectCast(sender, Label).BackColor = Color.Gray
            If (CType(sender, Label)).Text.StartsWith("In") Then
                lblBars.BackColor = Color.Gray
                msSelectedSignal = "I"
            ElseIf (CType(sender, Label)).Text.StartsWith("bars") Then
                lblInSignal.BackColor = Color.Gray
                msSelectedSignal = "I"
            Else
                msSelectedSignal = CType(sender, Label).Text.First
            End If
            cmdUp.Enabled = True
            cmdDown.Enabled = True

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Focus moving to cmdUp or cmdDown keeps the selection so their click can still use it. Any
    ''' other focus change clears the highlight, disables both buttons and empties msSelectedSignal.
    ''' </summary>
    Private Sub ctl_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblNew.LostFocus, _
        lblForming.LostFocus, lblInSignal.LostFocus, lblPatterns.LostFocus, _
        lblReinforcing.LostFocus
        Dim sStack As String = String.Empty

        Try
            If cmdUp.Focused Then Exit Sub
            If cmdDown.Focused Then Exit Sub

            DirectCast(sender, Label).BackColor = Control.DefaultBackColor
            If (CType(sender, Label)).Text.StartsWith("In") Then
                lblBars.BackColor = Control.DefaultBackColor
            End If
            cmdUp.Enabled = False
            cmdDown.Enabled = False
            msSelectedSignal = ""

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Both buttons share this handler. The sender decides the direction, and up means a lower
    ''' index in msPriority. At either end of the string, a move past the edge is ignored.
    ''' </summary>
    Private Sub cmdUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdUp.Click, cmdDown.Click
        Dim sStack As String = String.Empty

        Try
            If msSelectedSignal = "" Then Exit Sub 'Calling from code?

            ' IndexOf finds the first occurrence of the selected letter. A letter not present in
            ' msPriority ends the handler.
            Dim nSelected As Integer = msPriority.IndexOf(msSelectedSignal)
            If nSelected < 0 Then Exit Sub
            Dim blnUp = (sender Is cmdUp)
            If blnUp AndAlso nSelected = 0 Then Exit Sub
            If blnUp = False AndAlso nSelected = msPriority.Length - 1 Then Exit Sub

            Dim oControlToMove As Panel
            ' Maps the selected letter to the panel that shows that row. The panels' Top values
            ' are what visually order the rows.
            Select Case msSelectedSignal
                Case "N"
                    oControlToMove = pnlNew
                Case "F"
                    oControlToMove = pnlForming
                Case "R"
                    oControlToMove = pnlReinforcing
                Case "I"
                    oControlToMove = pnlInSignal
                Case "C"
                    oControlToMove = pnlPattern
                Case Else
                    Debug.Assert(False)
                    Exit Sub
            End Select

            ' The neighbouring letter, one position before (up) or after (down) the selected one,
            ' is the row to swap with.
            Dim vSwapPriority As String = msPriority.Substring(CInt(IIf(blnUp, nSelected - 1, nSelected + 1)), 1)

            Dim nYTemp As Integer
            ' The neighbour panel takes the moving panel's Top, and the moving panel then takes
            ' the neighbour's old Top, so the two rows exchange places.
            Select Case vSwapPriority
                Case "N"
                    nYTemp = pnlNew.Top
                    pnlNew.Top = oControlToMove.Top
                Case "F"
                    nYTemp = pnlForming.Top
                    pnlForming.Top = oControlToMove.Top
                Case "R"
                    nYTemp = pnlReinforcing.Top
                    pnlReinforcing.Top = oControlToMove.Top
                Case "I"
                    nYTemp = pnlInSignal.Top
                    pnlInSignal.Top = oControlToMove.Top
                Case "C"
                    nYTemp = pnlPattern.Top
                    pnlPattern.Top = oControlToMove.Top
            End Select
            oControlToMove.Top = nYTemp

            ' Example: msPriority "NFRIC", selected "R" at index 2, Up. The swap letter is "F".
            ' Replace gives "NRRIC", Remove(2,1) gives "NRIC", Insert gives "NRFIC". Lengths never
            ' change, because only single characters are replaced.
            msPriority = msPriority.Replace(vSwapPriority, msSelectedSignal)  'This will remove other occurences (In signal and in bars)
            msPriority = msPriority.Remove(nSelected, 1)
            msPriority = msPriority.Insert(nSelected, vSwapPriority)

            ' The new order is reported at once, so the potential reflects the changed priority.
            RaiseEvent OnUpdateTradeThrottlePotential(False)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sStack, True)
        End Try
    End Sub
#Region "Use Available BP button"

    ''' <summary>
    ''' Both raises run synchronously in order. Listeners finish the full-BP calculation before the
    ''' second call restores normal availability.
    ''' </summary>
    Private Sub cmdUseAvailableBP_Click(sender As Object, e As EventArgs) Handles cmdUseAvailableBP.Click
        Dim sStack As String = String.Empty

        Try
            Dim sErr As String = ""

            If mbInitialized = False Then Exit Sub

            If ValidateUI(sErr) = False Then Exit Sub

            'Use 100% bp
            RaiseEvent OnUpdateTradeThrottlePotential(True)

            'Return to normal bp availability
            RaiseEvent OnUpdateTradeThrottlePotential(False)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sStack, True)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Unlike most handlers here, this one has no mbInitialized or ValidateUI check, so it also
    ''' raises during form setup.
    ''' </summary>
    Private Sub chkUsePriority_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
        chkUsePriority.CheckedChanged
        Dim sStack As String = String.Empty

        Try
            RaiseEvent OnUpdateTradeThrottlePotential(False)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sStack, True)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Preset labels put the long/short ratio slider at fixed positions, from 6 for this label down
    ''' to 0 for lbl01, and are ignored while chkAny is checked. Changing Value also fires
    ''' ctlSettingsChanged through ValueChanged, so listeners may be notified twice.
    ''' mfCurrentSliderLS is not synced, so later T/G presses step from the accumulator's old value.
    ''' </summary>
    Private Sub lbl10_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbl10.Click
        Dim sStack As String = String.Empty

        Try
            If chkAny.Checked Then Exit Sub
            trkLSRatio.Value = 6
            RaiseEvent OnUpdateTradeThrottlePotential(False)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Preset position 5, with the same rules as lbl10_Click.
    ''' </summary>
    Private Sub lbl31_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbl31.Click
        Dim sStack As String = String.Empty

        Try
            If chkAny.Checked Then Exit Sub
            trkLSRatio.Value = 5
            RaiseEvent OnUpdateTradeThrottlePotential(False)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sStack, True)
        End Try

    End Sub


    ''' <summary>
    ''' Preset position 4, with the same rules as lbl10_Click.
    ''' </summary>
    Private Sub lbl21_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbl21.Click
        Dim sStack As String = String.Empty

        Try
            If chkAny.Checked Then Exit Sub
            trkLSRatio.Value = 4
            RaiseEvent OnUpdateTradeThrottlePotential(False)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Preset position 3, with the same rules as lbl10_Click.
    ''' </summary>
    Private Sub lbl11_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbl11.Click
        Dim sStack As String = String.Empty

        Try
            If chkAny.Checked Then Exit Sub
            trkLSRatio.Value = 3
            RaiseEvent OnUpdateTradeThrottlePotential(False)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Preset position 2, with the same rules as lbl10_Click.
    ''' </summary>
    Private Sub lbl12_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbl12.Click
        Dim sStack As String = String.Empty

        Try
            If chkAny.Checked Then Exit Sub
            trkLSRatio.Value = 2
            RaiseEvent OnUpdateTradeThrottlePotential(False)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Preset position 1, with the same rules as lbl10_Click.
    ''' </summary>
    Private Sub lbl13_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbl13.Click
        Dim sStack As String = String.Empty

        Try
            If chkAny.Checked Then Exit Sub
            trkLSRatio.Value = 1
            RaiseEvent OnUpdateTradeThrottlePotential(False)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Preset position 0, the slider's lowest preset here, with the same rules as lbl10_Click.
    ''' </summary>
    Private Sub lbl01_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbl01.Click
        Dim sStack As String = String.Empty

        Try
            If chkAny.Checked Then Exit Sub
            trkLSRatio.Value = 0
            RaiseEvent OnUpdateTradeThrottlePotential(False)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Manual recalculation on cmdUpdate, with no initialization or validation check.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdUpdate.Click
        Dim sStack As String = String.Empty

        Try
            RaiseEvent OnUpdateTradeThrottlePotential(False)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the equity settings dialog with the current fields. Only on OK are the values read
    ''' back into the same fields, plus bNewTrailingChoke. Listeners are then told in order: status
    ''' first, then potential, then the choke, the last only when bNewTrailingChoke is set.
    ''' </summary>
    Private Sub lblSettings_Click(sender As Object, e As EventArgs) Handles lblSettings.Click
        Dim sStack As String = String.Empty

        Try
            Dim bNewTrailingChoke As Boolean
            Dim oEditSettings As New frmThrottleEquitySettings
            oEditSettings.Initialize(mbUpdateSeconds, mnUpdateSeconds, mbMinShortPrice, mfMinShortPrice, mbMaxBidAskSpread, mfMaxBidAskSpread, mbMaxBidAskPercent, _
                                     mbMaxSharesPerTrade, mnMaxSharesPerTrade, mbTradeInIncrements, mnTradeInIncrements, mbAllowOddLots, mbTrailingChoke, mbTickChoke, mbChokeInPnts)

            oEditSettings.ShowDialog()
            If oEditSettings.DialogResult = Windows.Forms.DialogResult.OK Then
                oEditSettings.GetValues(mbUpdateSeconds, mnUpdateSeconds, mbMinShortPrice, mfMinShortPrice, mbMaxBidAskSpread, mfMaxBidAskSpread, mbMaxBidAskPercent, _
                mbMaxSharesPerTrade, mnMaxSharesPerTrade, mbTradeInIncrements, mnTradeInIncrements, mbAllowOddLots, mbTrailingChoke, mbTickChoke, mbChokeInPnts, bNewTrailingChoke)

                RaiseEvent OnUpdateThrottleStatus()
                RaiseEvent OnUpdateTradeThrottlePotential(False)
                If bNewTrailingChoke Then RaiseEvent OnChokeThrottle()

                lblChokeType.Text = TL(CStr(IIf(mbChokeInPnts, "pts", "%"))) 'Change %pts on line 4 when choke type changes.
                ' The unit labels follow mbChokeInPnts and show "pts" for points or "%" for
                ' percent, translated through TL.
                lblPercent4.Text = TL(CStr(IIf(mbChokeInPnts, "pts", "%")))
                lblPercent5.Text = TL(CStr(IIf(mbChokeInPnts, "pts", "%")))
                lblChokeType.Text = TL(CStr(IIf(mbTrailingChoke, "TP", "FL"))) '.... on line 3 when choke type change
            End If
            ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here
            ' after its values have been read.
            oEditSettings.Dispose()

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Re-entry flag for the timer tick. It is set only inside moTradeThrottleTimer_Tick and
    ''' cleared in its Finally.
    ''' </summary>
    Private mbBusy As Boolean
    Private Sub moTradeThrottleTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles moTradeThrottleTimer.Tick
        Dim sStack As String = String.Empty

        Try
            ' A tick arriving while a previous refresh is still in progress is dropped rather than
            ' queued.
            If mbBusy Then Exit Sub
            mbBusy = True
            Try

                ' In either replay mode no refresh is requested. Otherwise a refresh happens only
                ' while the form is visible and a trade plan manager exists.
                If goGlobals.Mode = enuMode.EquityReplay OrElse goGlobals.Mode = enuMode.OptionsReplay Then
                    'No updates.
                ElseIf Me.Visible AndAlso Not (goBrokerManager.TradePlanManager Is Nothing) Then
                    ' mbThrottleUpdateUI is cleared before each timer-driven refresh.
                    mbThrottleUpdateUI = False
                    goBrokerManager.TradePlanManager.RefreshTradeThrottle(False)
                End If

            Finally
                ' Clearing the flag in Finally means a refresh that throws does not leave mbBusy
                ' set, which would make every later tick exit early.
                mbBusy = False
            End Try

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sStack, True)
        End Try
    End Sub

End Class
