' Drives the throttle window's sliders and limit labels: it translates captions and tooltips,
' turns trackbar positions into displayed values scaled by the numbers shown in lblMaxMargin,
' lblMinChoke and lblMaxChoke, and lets a click on one of those labels open a dialog that changes
' the bound. Those label texts are the shared state here, because the scroll handlers parse them
' as Single and the dialogs use them as limits. After a change, events are raised so listeners can
' recompute throttle potential and status or apply the choke. Scroll and keypress handling stays
' inert until InitializeNSComponents sets mbInitialized.
Imports System.Threading

Imports ZenveLor
Imports VTTradePlanEngine110
Imports VTProcess110
Imports VelnoMex
Imports SyvaNo

Partial Public Class frmTradeThrottle
    Inherits frmThrottleBase

    Private WithEvents moTradeThrottleTimer As Windows.Forms.Timer

    ''' <summary>
    ''' This only sets mbInitialized. Until it runs, the scroll and keypress handlers return at
    ''' once, so ValueChanged events raised while controls are being set up do nothing.
    ''' </summary>
    Protected Overrides Sub InitializeNSComponents()

        mbInitialized = True

    End Sub

    ''' <summary>
    ''' Every caption goes through TL. The tooltip texts are passed as literals without TL.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        lblTotalAllocation.Text = TL("Equity:")
        lblChoke.Text = TL("Choke:")
        lblPerTradeAllocation.Text = TL("% Eq / Trade:")
        chkAny.Text = TL("Any")
        lblLSRatio.Text = TL("L:S")
        lbl10.Text = TL("1:0")
        lbl31.Text = TL("3:1")
        lbl21.Text = TL("2:1")
        lbl11.Text = TL("1:1")
        lbl12.Text = TL("1:2")
        lbl13.Text = TL("1:3")
        lbl01.Text = TL("0:1")
        lblNew.Text = TL("New")
        lblForming.Text = TL("Forming")
        lblReinforcing.Text = TL("Reinforcing")
        lblInSignal.Text = TL("In <=")
        lblPatterns.Text = TL("Chart Pattern")
        lblNew.Text = TL("New")

        ' Hex code points 2191 and 2193 are parsed to integers and turned into the Unicode up and
        ' down arrow characters for the priority buttons.
        cmdUp.Text = TL(Char.ConvertFromUtf32(Convert.ToInt32("2191", 16)))
        cmdDown.Text = TL(Char.ConvertFromUtf32(Convert.ToInt32("2193", 16)))

        ttMain.SetToolTip(chkAny, "Trade any Long and Short Signals regardless of their Ratio")
        ttMain.SetToolTip(lblLSRatio, "Long/Short Ratio for Trading")
        ttMain.SetToolTip(trkLSRatio, "Set the Long/Short Ratio for Trading")
        ttMain.SetToolTip(lblLSStatus, "Open Long and Short Positions")
        ttMain.SetToolTip(trkTotalAllocation, "Set the Maximum Total Allocation (% of Equity)")
        ttMain.SetToolTip(lblTotalAllocation, "Maximum Total Allocation (% of Equity)")
        ttMain.SetToolTip(lblChokeType, "Choke stop type: Fixed Loss or Simple Trailing Profit")
        ttMain.SetToolTip(trkChoke, "Set the Choke Level")
        ttMain.SetToolTip(lblChoke, "Current Choke Level")
        ttMain.SetToolTip(cmdChoke, "Apply Choke Level")
        ttMain.SetToolTip(nudBPperTrade, "Set the Allocation per Trade (% of Equity)")
        ' vbCrLf splits each meter tooltip into one line per colour legend entry.
        ttMain.SetToolTip(ctlMargin, "Equity Meter:" & vbCrLf & "Orders (yellow)" & vbCrLf &
                          "Positions (blue)" & vbCrLf & "Non-Throttle Positions (grey)" & vbCrLf & "Expected Margin (black mark)")
        ttMain.SetToolTip(ctlChoke, "Choke Meter:" & vbCrLf & "Trades moving away from Choke Stop (green)" & vbCrLf &
                          "Trades moving toward Choke Stop (red)" & vbCrLf & "Average Distance from Choke Stop (black mark)")
        ttMain.SetToolTip(ctlDirection, "Trade Meter:" & vbCrLf & "Long Exposure (green)" & vbCrLf & "Short Exposure (red)")
        ttMain.SetToolTip(lblMaxMargin, "Click to change the Maximum Total Allocation (% of Equity) displayed")
        ttMain.SetToolTip(lblMinChoke, "Click to change the Minimum Choke displayed")
        ttMain.SetToolTip(lblMaxChoke, "Click to change the Maximum Choke displayed")
        ttMain.SetToolTip(lblSettings, "Click to change the Settings for Equity Trades")
        ttMain.SetToolTip(cmdUseAvailableBP, "Set the Allocation per Trade to use all specified Equity.")
        ttMain.SetToolTip(cmdUp, "Increase Priority of selected Signal")
        ttMain.SetToolTip(cmdDown, "Decrease Priority of selected Signal")
        ttMain.SetToolTip(chkNewSignal, "Allow Trading New Signals (Available/All)")
        ttMain.SetToolTip(lblNew, "Allow Trading New Signals (Available/All)")
        ttMain.SetToolTip(chkFormingSignal, "Allow Trading Forming Signals (Available/All)")
        ttMain.SetToolTip(lblForming, "Allow Trading Forming Signals (Available/All)")
        ttMain.SetToolTip(chkReinforcingSignal, "Allow Trading Reinforcing Signals (Available/All)")
        ttMain.SetToolTip(lblReinforcing, "Allow Trading Reinforcing Signals (Available/All)")
        ttMain.SetToolTip(chkInSignal, "Allow Trading Signals fired within the Number of Bars specified (Available/All)")
        ttMain.SetToolTip(lblInSignal, "Allow Trading Signals fired within the Number of Bars specified (Available/All)")
        ttMain.SetToolTip(lblBars, "Allow Trading Signals fired within the Number of Bars specified (Available/All)")
        ttMain.SetToolTip(chkPattern, "Allow Trading Chart Patterns (Available/All)")
        ttMain.SetToolTip(lblPatterns, "Allow Trading Chart Patterns (Available/All)")
        ttMain.SetToolTip(chkUsePriority, "Trade based on specified Priority")
        ttMain.SetToolTip(chkRequireSignal, "Require a Trading Signal")
        ttMain.SetToolTip(chkRequirePattern, "Require a Chart Pattern")
        ttMain.SetToolTip(chkGroupConf, "Require Group Confirmation from the Number of Symbols specified using any combination of the enabled signal types")
    End Sub

    ''' <summary>
    ''' Settings are saved before any close warning, so they are kept even if the close is later
    ''' cancelled.
    ''' </summary>
    Private Sub frmTradeThrottle_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Const sPROC As String = "frmTradeThrottle_FormClosing"
        Dim sNativeInfo As String = String.Empty

        Try
            SaveSettings()

            ' The warning is raised only for a user-initiated close, and only when
            ' mbDontWarnOnClose is False. Closes by the system or by code skip it.
            If Not mbDontWarnOnClose AndAlso e.CloseReason = CloseReason.UserClosing Then
                RaiseEvent OnExitThrottle(e.Cancel)
            End If

            ' e.Cancel is read after OnExitThrottle is raised. Auto trading is unchecked only when
            ' the close actually proceeds.
            If Not e.Cancel Then
                chkEnableAutoTrade.Checked = False
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    Private Sub chkEnableAutoTrade_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Const sPROC As String = "chkEnableAutoTrade_CheckedChanged"
        Dim sNativeInfo As String = String.Empty

        Try
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Handling ValueChanged as well as Scroll means a value set in code also refreshes
    ''' txtTotalAllocation. lblMaxMargin_Click relies on this when it calls the method with Nothing
    ''' arguments, which it ignores.
    ''' </summary>
    Private Sub trkTotalAllocation_Scroll(ByVal sender As Object, ByVal e As System.EventArgs) Handles trkTotalAllocation.Scroll, trkTotalAllocation.ValueChanged
        Const sPROC As String = "trkTotalAllocation_Scroll"
        Dim sNativeInfo As String = String.Empty

        Try
            Dim fMaxVal As Single

            Dim sMsg As String = ""

            ' If ValidateUI fails, the text box keeps its old value and nothing is reported here.
            If Not mbInitialized Then Exit Sub
            If Not ValidateUI(sMsg) Then
                Exit Sub
            End If
            ' The label holds the top of the allocation scale. A non-numeric label text makes
            ' CType throw, and the filter below then handles it.
            fMaxVal = CType(lblMaxMargin.Text, Single)
            ' The trackbar position is scaled to the label's maximum. For example, with the label
            ' at 200, Value 50 and Maximum 100, 200 * 50 / 100 = 100, which is shown as "100".
            txtTotalAllocation.Text = TL(Math.Round(fMaxVal * trkTotalAllocation.Value / trkTotalAllocation.Maximum, 2).ToString)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Scrolling only previews the choke level in cmdChoke's caption. The level is applied
    ''' separately, in trkChoke_MouseUp.
    ''' </summary>
    Private Sub trkChoke_Scroll(ByVal sender As Object, ByVal e As System.EventArgs) Handles trkChoke.Scroll, trkChoke.ValueChanged
        Const sPROC As String = "trkChoke_Scroll"
        Dim sNativeInfo As String = String.Empty

        Try
            Dim fMinVal As Single
            Dim fMaxVal As Single

            Dim sMsg As String = ""

            If Not mbInitialized Then Exit Sub
            If Not ValidateUI(sMsg) Then
                Exit Sub
            End If
            fMinVal = CType(lblMinChoke.Text, Single)
            fMaxVal = CType(lblMaxChoke.Text, Single)
            ' Linear interpolation between the min and max labels. For example, with min 2, max 10
            ' and a trackbar range of 0 to 100 at Value 25, 2 + 8 * 25 / 100 = 4, so the button
            ' reads "4".
            cmdChoke.Text = TL(Math.Round(fMinVal + (fMaxVal - fMinVal) * (trkChoke.Value - trkChoke.Minimum) / (trkChoke.Maximum - trkChoke.Minimum), 2).ToString)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' The choke is applied both when the mouse is released on the trackbar and when cmdChoke is
    ''' clicked. Keyboard scrolling raises no MouseUp, so a value changed that way is applied only
    ''' by the button.
    ''' </summary>
    Private Sub trkChoke_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles trkChoke.MouseUp, cmdChoke.Click
        Const sPROC As String = "trkChoke_MouseUp"
        Dim sNativeInfo As String = String.Empty

        Try

            RaiseEvent OnChokeThrottle()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    Private Sub chkAny_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkAny.CheckedChanged
        Const sPROC As String = "chkAny_CheckedChanged"
        Dim sNativeInfo As String = String.Empty

        Try
            ' When "Any" is checked, the L:S ratio is ignored, so its trackbar is disabled.
            trkLSRatio.Enabled = Not chkAny.Checked

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    Private Sub lblMaxMargin_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblMaxMargin.Click
        Const sPROC As String = "lblMaxMargin_Click"
        Dim sNativeInfo As String = String.Empty

        Try
            Dim fTotalPositionsValue As Double
            Dim fMaxVal As Single
            Dim dlg As New frmThrottleSetting

            ' Both figures come from the default account of the default broker.
            fTotalPositionsValue = modUtilityMain.goBrokerManager.DefaultBroker.DefaultAccount.TotalPositionsValue
            ' This computes the share of equity already in positions as a percentage, positions /
            ' (buying power + positions) * 100, floored at 1 and rounded to 2 places. For example,
            ' 20000 in positions with 80000 buying power gives 20000 * 100 / 100000 = 20.
            fMaxVal = CSng(Math.Round(Math.Max(1, fTotalPositionsValue * 100 / (modUtilityMain.goBrokerManager.DefaultBroker.DefaultAccount.CurrentBP + fTotalPositionsValue)), 2))

            ' The current label value is passed with fMaxVal and 400 as the range arguments, in
            ' the same slot order the choke dialogs use for their lower and upper bounds.
            dlg.Initialize("Max Margin", CType(lblMaxMargin.Text, Single), fMaxVal, 400)

            ' ShowDialog does not dispose the form on close. That is why GetValue can still be
            ' read afterwards, and why Dispose is called explicitly below.
            dlg.ShowDialog()

            If dlg.DialogResult = Windows.Forms.DialogResult.OK Then
                ' The label is updated first, because trkTotalAllocation_Scroll, called at the end
                ' of this block, parses it to rescale the displayed allocation.
                lblMaxMargin.Text = dlg.GetValue().ToString
                SetTotalAllocation()
                RaiseEvent OnUpdateTradeThrottlePotential(False)
                RaiseEvent OnUpdateThrottleStatus()
                ' Calling the handler directly refreshes txtTotalAllocation against the new
                ' maximum without moving the trackbar.
                trkTotalAllocation_Scroll(Nothing, Nothing)
            End If

            dlg.Dispose()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    Private Sub lblMinChoke_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblMinChoke.Click
        Const sPROC As String = "lblMinChoke_Click"
        Dim sNativeInfo As String = String.Empty

        Try
            Dim dlg As New frmThrottleSetting

            ' The new minimum choke is offered within 0 and the current maximum choke label value.
            dlg.Initialize("Min Choke", CType(lblMinChoke.Text, Single), 0, CType(lblMaxChoke.Text, Single))

            dlg.ShowDialog()

            If dlg.DialogResult = Windows.Forms.DialogResult.OK Then
                lblMinChoke.Text = dlg.GetValue().ToString
                ' SetChoke runs after the label changes, and then listeners are told to refresh
                ' throttle status. cmdChoke's caption is not recomputed here.
                SetChoke()
                RaiseEvent OnUpdateThrottleStatus()
            End If

            dlg.Dispose()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    Private Sub lblMaxChoke_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblMaxChoke.Click
        Const sPROC As String = "lblMaxChoke_Click"
        Dim sNativeInfo As String = String.Empty

        Try
            Dim dlg As New frmThrottleSetting

            ' The maximum choke is offered within the current minimum choke and 100, mirroring the
            ' minimum dialog.
            dlg.Initialize("Max Choke", CType(lblMaxChoke.Text, Single), CType(lblMinChoke.Text, Single), 100)

            dlg.ShowDialog()

            If dlg.DialogResult = Windows.Forms.DialogResult.OK Then
                lblMaxChoke.Text = dlg.GetValue().ToString
                SetChoke()
                RaiseEvent OnUpdateThrottleStatus()
            End If

            dlg.Dispose()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    Private Sub txt_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtGroupSignals.KeyPress, txtInBars.KeyPress
        Const sPROC As String = "txt_KeyPress"
        Dim sNativeInfo As String = String.Empty

        Try
            If Not mbInitialized Then Exit Sub
            ' Only the characters 0 to 9 (codes 48 to 57) and backspace (8) get through. Any other
            ' key is marked Handled so it never reaches txtGroupSignals or txtInBars.
            If (Asc(e.KeyChar) < 48 Or Asc(e.KeyChar) > 57) AndAlso Asc(e.KeyChar) <> 8 Then e.Handled = True

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

End Class
