''' <summary>
''' Edits a group trader settings record in a WinForms user control. Initialize fills the controls
''' from the record, and GetSettings writes them back into a caller-owned record passed ByRef. The
''' ETF flag passed to Initialize is kept in mbETF. It decides whether a Weight sort field is
''' offered, which ETF-specific labels and checkbox appear, and how far down the sort list weighted
''' voting stays allowed. The key-press handlers let only digits and Backspace into three numeric
''' boxes. The sort-field handler keeps the weighted-voting checkbox in step with the selected
''' index.
''' </summary>
Public Class ctlGroupTraderSettings

    ''' <summary>
    ''' Set once per Initialize and read by both weighted-voting index checks, so it must be
    ''' assigned before the combo selection changes.
    ''' </summary>
    Private mbETF As Boolean

    Public Sub Initialize(ByVal asField() As String, ByVal asCaption() As String, ByVal nNumFields As Integer, ByVal tSettings As ZenveLor.TypeGroupTraderSettings, ByVal bETF As Boolean)
        Dim sEH As String = String.Empty

        Try

            ' Assigned before the combo is filled, because setting SelectedIndex below raises
            ' cmbSortField_SelectedIndexChanged, which reads mbETF.
            mbETF = bETF

            cmbSortField.Items.Clear()
            For i As Integer = 0 To nNumFields - 1

                ' don't include Weights when doing stocks - but keep for ETF voting
                If bETF OrElse asField(i).ToUpper() <> "WEIGHT" Then
                    ' The combo index counts only added items, so when Weight is skipped for
                    ' stocks every later field moves up one position.
                    cmbSortField.Items.Add(New VelnoMex.modAppUtils.ListItem(asField(i), asCaption(i)))
                    ' Matching ignores case, and if several fields match, the last one stays
                    ' selected.
                    If String.Compare(asField(i), tSettings.sSortField, True) = 0 Then cmbSortField.SelectedIndex = cmbSortField.Items.Count - 1
                End If
            Next i
            ' Falls back to the first item when nothing matched; this line throws if nNumFields is
            ' zero or no fields were added.
            If cmbSortField.SelectedIndex < 0 Then cmbSortField.SelectedIndex = 0
            txtTopCharts.Text = tSettings.nTopCharts.ToString
            txtLoopback.Text = tSettings.nLoopBack.ToString
            ' The fraction is shown as a percentage, for example 0.6 displays as 60.
            txtPercent.Text = (tSettings.fPercentage * 100).ToString

            ' The checkbox is the inverse of bAnalyzeAll.
            chkAnalyzeTopMembers.Checked = Not tSettings.bAnalyzeAll
            chkNewSignals.Checked = tSettings.bUseNewAndReinforced
            Select Case tSettings.nVotingMethod
                Case ZenveLor.enuGroupVotingMethod.enuMajority
                    optMajority.Checked = True
                Case ZenveLor.enuGroupVotingMethod.enuAll
                    optAll.Checked = True
                Case ZenveLor.enuGroupVotingMethod.enuPercentage
                    optPercent.Checked = True
                ' Unknown voting methods are shown as Majority, which GetSettings then saves back
                ' as Majority.
                Case Else
                    optMajority.Checked = True
            End Select
            ' Runs after the selection is final, so weighted voting is ticked only when the stored
            ' flag is set and the index is within the limit: up to 3 for ETF, up to 2 otherwise.
            ' With ETF and index 4, the box stays unchecked.
            chkWeightedVoting.Checked = tSettings.bWeightedVoting AndAlso cmbSortField.SelectedIndex <= CInt(IIf(mbETF, 3, 2))
            chkPlotGroupChart.Checked = tSettings.bPlotGroupChart
            chkFastPlotting.Checked = tSettings.bFastPlotting
            chkRunStrategiesOnGroupSymbols.Checked = tSettings.bRunStrategiesOnGroupSymbols
            chkPlotETFOnly.Checked = tSettings.bPlotMainSymbolOnly

            If bETF Then
                chkRunStrategiesOnGroupSymbols.Text = ZenveLor.modLocalize.TL("Run Strategies on ETF Symbols")
                chkPlotGroupChart.Text = ZenveLor.modLocalize.TL("Always Plot the ETF Chart when Plotting the Members")
                lblPercent.Text = ZenveLor.modLocalize.TL("% of the charts (weights) must fire Long (or Short)")
            Else
                ' For stocks the box is hidden but still holds the stored value, which GetSettings
                ' saves unchanged.
                chkPlotETFOnly.Visible = False
            End If

            ' Custom parameters -----------------------------------
            txtCorrelationPeriods.Text = CStr(tSettings.nCorrelationPeriods)
            txtCorrelationEMAPeriods.Text = CStr(tSettings.nCorrelationEMAPeriods)
            txtCorrelationSecandPeriods.Text = CStr(tSettings.nCorrelationSecantPeriods)

            txtBetaCorrelationPeriods.Text = CStr(tSettings.nBetaCorrelationPeriods)
            txtRelativeStrenghtPeriods.Text = CStr(tSettings.nRelativeStrengthPeriods)

            ' All three parameter groups share one authorization result; hidden groups still keep
            ' and return their values.
            grpCorrelationParams.Visible = goSecurity.AuthorizedDalrizaInternal()
            grpBetaParams.Visible = goSecurity.AuthorizedDalrizaInternal()
            grpRelativeStrengthParams.Visible = goSecurity.AuthorizedDalrizaInternal()

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEH)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, False)
        End Try

    End Sub

    Public Sub GetSettings(ByRef tSettings As ZenveLor.TypeGroupTraderSettings)
        Dim sEH As String = String.Empty

        Try

            ' Reads the data stored with the selected ListItem, not its caption.
            tSettings.sSortField = CStr(CType(cmbSortField.Items(cmbSortField.SelectedIndex), VelnoMex.modAppUtils.ListItem).oData)
            ' Zeroing first means that non-numeric or empty text saves 0 for these three fields.
            tSettings.nTopCharts = 0
            tSettings.nLoopBack = 0
            tSettings.fPercentage = 0

            If IsNumeric(txtTopCharts.Text) Then tSettings.nTopCharts = Integer.Parse(txtTopCharts.Text)
            If IsNumeric(txtLoopback.Text) Then tSettings.nLoopBack = Integer.Parse(txtLoopback.Text)
            ' The percentage is turned back into a fraction and capped at 1, so typing 150 gives
            ' 1.5, which is stored as 1.
            If IsNumeric(txtPercent.Text) Then tSettings.fPercentage = Single.Parse(txtPercent.Text) / 100
            If tSettings.fPercentage > 1 Then tSettings.fPercentage = 1
            tSettings.bAnalyzeAll = Not chkAnalyzeTopMembers.Checked
            tSettings.bUseNewAndReinforced = chkNewSignals.Checked
            ' The option buttons are checked in this order, and Majority is the fallback when none
            ' is set.
            If optMajority.Checked Then
                tSettings.nVotingMethod = ZenveLor.enuGroupVotingMethod.enuMajority
            ElseIf optAll.Checked Then
                tSettings.nVotingMethod = ZenveLor.enuGroupVotingMethod.enuAll
            ElseIf optPercent.Checked Then
                tSettings.nVotingMethod = ZenveLor.enuGroupVotingMethod.enuPercentage
            Else
                tSettings.nVotingMethod = ZenveLor.enuGroupVotingMethod.enuMajority
            End If
            tSettings.bWeightedVoting = chkWeightedVoting.Checked
            tSettings.bPlotGroupChart = chkPlotGroupChart.Checked
            tSettings.bFastPlotting = chkFastPlotting.Checked
            tSettings.bPlotMainSymbolOnly = chkPlotETFOnly.Checked
            tSettings.bRunStrategiesOnGroupSymbols = chkRunStrategiesOnGroupSymbols.Checked

            ' custom parameters -----------------------------
            If IsNumeric(txtCorrelationPeriods.Text) Then tSettings.nCorrelationPeriods = CInt(txtCorrelationPeriods.Text)
            If IsNumeric(txtCorrelationEMAPeriods.Text) Then tSettings.nCorrelationEMAPeriods = CInt(txtCorrelationEMAPeriods.Text)
            If IsNumeric(txtCorrelationSecandPeriods.Text) Then tSettings.nCorrelationSecantPeriods = CInt(txtCorrelationSecandPeriods.Text)

            If IsNumeric(txtBetaCorrelationPeriods.Text) Then tSettings.nBetaCorrelationPeriods = CInt(txtBetaCorrelationPeriods.Text)
            If IsNumeric(txtRelativeStrenghtPeriods.Text) Then tSettings.nRelativeStrengthPeriods = CInt(txtRelativeStrenghtPeriods.Text)


        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEH)
            ' Errors are logged with False as the final argument, whereas the event handlers pass
            ' True.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, False)
        End Try


    End Sub

    Private Sub txtPercent_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPercent.KeyPress
        Dim sEH As String = String.Empty

        Try

            ' Setting Handled to True cancels the keystroke, so rejected characters never reach
            ' the text box.
            e.Handled = Not IsKeyPressValid(e.KeyChar)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEH)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, True)
        End Try

    End Sub

    Private Sub txtTopCharts_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtTopCharts.KeyPress
        Dim sEH As String = String.Empty

        Try
            e.Handled = Not IsKeyPressValid(e.KeyChar)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEH)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, True)
        End Try

    End Sub

    Private Sub txtLoopback_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtLoopback.KeyPress
        Dim sEH As String = String.Empty

        Try
            e.Handled = Not IsKeyPressValid(e.KeyChar)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEH)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, True)
        End Try

    End Sub

    ''' <summary>
    ''' Shared by the three numeric boxes. It accepts any Unicode digit character plus Backspace,
    ''' and rejects everything else with a beep.
    ''' </summary>
    Private Function IsKeyPressValid(ByVal chrKeyPressed As Char) As Boolean

        If Char.IsNumber(chrKeyPressed) OrElse Asc(chrKeyPressed) = 8 Then
            ' Check for a numeric value and also the Backspace key to
            ' allow the user to fill in a blank string.
            Return True
        Else
            Beep()
            Return False
        End If

    End Function

    Private Sub cmbSortField_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbSortField.SelectedIndexChanged
        Dim sEH As String = String.Empty
        Try

            ' Uses the same index limit as Initialize: 3 with ETF, 2 otherwise. Moving past it
            ' clears and disables weighted voting, and moving back re-enables the box without
            ' re-checking it.
            If cmbSortField.SelectedIndex > CInt(IIf(mbETF, 3, 2)) Then
                chkWeightedVoting.Checked = False
                chkWeightedVoting.Enabled = False
            Else
                chkWeightedVoting.Enabled = True
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEH)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, True)
        End Try

    End Sub
End Class
