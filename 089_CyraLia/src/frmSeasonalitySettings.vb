' A modal settings dialog for the seasonality analysis. ShowUI copies colors, thresholds, the
' statistics option, the date range and the period from the seasonality module into the controls,
' then shows the dialog. On OK it writes the values back and persists them. Each color button goes
' through EditColor, and the label's BackColor holds that color until ShowUI reads it back.
' cmdOK_Click returns OK only after ValidateData passes, so the write-back in ShowUI runs only on
' checked input. InitializePeriods fills the period list according to the user's authorization and
' profile type.
Imports ZenveLor.modLocalize
Imports VelnoMex.modUtility
Imports VelnoMex.modAppUtils
Imports VelnoMex
Imports ZenveLor

Friend Class frmSeasonalitySettings
    Inherits ZenveLor.frmBase
    ''' <summary>
    ''' Handles the okay event: validates the values and save them
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        ' st receives the native exception details from the filter. Only exceptions that
        ' FilterNativeException accepts are caught and logged here; any others propagate to the
        ' caller.
        Dim st = String.Empty
        Try
            ' DialogResult is assigned only when validation passes, which is what lets ShowUI go
            ' on to save. A failed check leaves the user in the dialog to correct the input.
            If ValidateData() Then
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), st)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & st, True)
        End Try
    End Sub
    ''' <summary>
    ''' Add/change the color attributed to upwards trend above the threshold
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmdColorUpAbove_Click(sender As Object, e As EventArgs) Handles cmdColorUpAbove.Click
        Dim st = String.Empty
        Try
            ' Each color button edits only its own label, and that label's BackColor is the
            ' working copy that ShowUI reads on OK.
            Me.EditColor(lblColorUpAbove)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), st)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & st, True)
        End Try
    End Sub
    ''' <summary>
    ''' Add/change the color attributed to upwards trend below the threshold
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmdColorUp_Click(sender As Object, e As EventArgs) Handles cmdColorUp.Click
        Dim st = String.Empty
        Try
            Me.EditColor(lblColorUp)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), st)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & st, True)
        End Try
    End Sub
    ''' <summary>
    ''' Add/change the color attributed to downwards trend not exceeding the threshold
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmdColorDown_Click(sender As Object, e As EventArgs) Handles cmdColorDown.Click
        Dim st = String.Empty
        Try
            Me.EditColor(lblColorDown)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), st)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & st, True)
        End Try
    End Sub
    ''' <summary>
    ''' Add/change the color attributed to downwards trend below the threshold
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmdColorDownBelow_Click(sender As Object, e As EventArgs) Handles cmdColorDownBelow.Click
        Dim st = String.Empty
        Try
            Me.EditColor(lblColorDownBelow)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), st)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & st, True)
        End Try
    End Sub
    ''' <summary>
    ''' Loads the settings and show the form
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ShowUI(ByRef bReloadData As Boolean) As Boolean
        ' Colors, thresholds and ShowStats are read through the module instance, while StartDate,
        ' EndDate and Period are reached through the CSeasonalityModule type itself.
        Dim oSeasonality As CSeasonalityModule = goGlobals.goSeasonalityModule

        'Load colors
        lblColorUpAbove.BackColor = oSeasonality.ColorUpAbove
        lblColorUp.BackColor = oSeasonality.ColorUp
        lblColorDown.BackColor = oSeasonality.ColorDown
        lblColorDownBelow.BackColor = oSeasonality.ColorDownBelow
        'Load Thresholds
        txtThresholdAvg.Text = Format$(oSeasonality.ThresholdAvg * 100, "0.0")
        ' The displayed text is kept so that, on OK, it can be compared with what the box then
        ' holds.
        Dim sAvgShown As String = txtThresholdAvg.Text
        ' The directional threshold is shown as a whole percent, so 0.05 shows as "5". A finer
        ' saved fraction is rounded for display only and kept on OK unless the value is edited;
        ' the average threshold (one decimal shown) likewise.
        txtThresholdDirectional.Text = Format$(oSeasonality.ThresholdDirectional * 100, "0")
        Dim sDirectionalShown As String = txtThresholdDirectional.Text
        'load colors picker custom colors
        goGlobals.goIni.LoadColorDialogCustomColors(ColorDialog1)
        'load grid statistics display option
        chkStats.Checked = oSeasonality.ShowStats
        'load analysis range
        dtpFrom.Value = CSeasonalityModule.StartDate
        dtpTo.Value = CSeasonalityModule.EndDate

        ' The period combo must be filled before ShowDialog, because the save step below reads its
        ' SelectedItem.
        InitializePeriods(CSeasonalityModule.Period, oSeasonality.AutoPeriod)
        'display settings form
        If Me.ShowDialog() <> Windows.Forms.DialogResult.OK Then
            ShowUI = False
            Exit Function
        End If
        'Save settings
        'save colors
        oSeasonality.ColorUpAbove = lblColorUpAbove.BackColor
        oSeasonality.ColorUp = lblColorUp.BackColor
        oSeasonality.ColorDown = lblColorDown.BackColor
        oSeasonality.ColorDownBelow = lblColorDownBelow.BackColor
        'save thresholds
        Dim sngTest As Single
        ' The comparison uses the trimmed text from ValidateData, so surrounding spaces alone do
        ' not count as an edit. Typing "12.50" over "12.5" does count, and it stores 0.125.
        If txtThresholdAvg.Text <> sAvgShown Then
            ' ValidateData has already required this text to be numeric before the dialog could
            ' close with OK. The percent is divided by 100, so "12.5" becomes 0.125.
            sngTest = CSng(txtThresholdAvg.Text)
            oSeasonality.ThresholdAvg = sngTest / 100
        End If
        ' Example: a saved 0.0537 shows as "5". Left untouched, it stays 0.0537. Typing "6" stores
        ' 0.06.
        If txtThresholdDirectional.Text <> sDirectionalShown Then
            sngTest = CSng(txtThresholdDirectional.Text)
            oSeasonality.ThresholdDirectional = sngTest / 100
        End If
        'save grid statistics display option
        oSeasonality.ShowStats = chkStats.Checked
        'set date range
        bReloadData = bReloadData Or oSeasonality.SetDateRange(dtpFrom.Value, dtpTo.Value)
        CSeasonalityModule.StartDate = dtpFrom.Value
        CSeasonalityModule.EndDate = dtpTo.Value

        ' The selected ListItem's oData carries the period. For the Auto entry it is -1, which is
        ' cast to the enum as is. InitializePeriods always leaves an item selected.
        CSeasonalityModule.Period = CType(CType(cmbPeriod.SelectedItem, ListItem).oData, enuSeasonalityPeriodicity)

        ' Persisting happens last, after every field on the module has been updated.
        oSeasonality.SaveSettings()
        Return True
    End Function
    ''' <summary>
    ''' Init period combobox
    ''' </summary>
    ''' <param name="nSelectPeriod"></param>
    ''' <param name="bAutoPeriod"></param>
    ''' <remarks></remarks>
    Private Sub InitializePeriods(ByVal nSelectPeriod As enuSeasonalityPeriodicity, ByVal bAutoPeriod As Boolean)
        'Initialize period array
        Dim anPeriod() As enuSeasonalityPeriodicity = New enuSeasonalityPeriodicity() {enuSeasonalityPeriodicity.enuSeasonalityQuarterly, enuSeasonalityPeriodicity.enuSeasonalityMonthly, _
                                                                                       enuSeasonalityPeriodicity.enuSeasonalityWeekOfYear, enuSeasonalityPeriodicity.enuSeasonalityWeekOfQuarter, _
                                                                                       enuSeasonalityPeriodicity.enuSeasonalityDayOfMonth, enuSeasonalityPeriodicity.enuSeasonalityDayOfWeek, enuSeasonalityPeriodicity.enuSeasonalityHourOfWeek, enuSeasonalityPeriodicity.enuSeasonalityHourOfDay}
        ' The labels are matched to anPeriod by index, so both arrays must keep the same order and
        ' length.
        Dim asPeriod() As String = New String() {"Quarter of Year", "Month of Year", "Week of Year", "Week of Quarter", "Day of Month", "Day of Week", "Hour of Week", "Hour of Day"}

        ' The Auto caption depends on whether the main periodicity is intraday; only its display
        ' text changes.
        Dim sPeriodAuto As String = TIIf(CPeriod.IsIntradayPeriodicity(goGlobals.MainPeriodicity), _
                                                "(Auto - Hour of Day)", _
                                                "(Auto - Month of Year)")

        Dim i As Integer
        'load periods
        If goSecurity.AuthorizedSeasonality2 Then
            Me.cmbPeriod.Items.Add(New ListItem(-1, sPeriodAuto))
            If bAutoPeriod Then
                Me.cmbPeriod.SelectedIndex = 0
            End If
        End If
        ' anPeriod has 8 entries. For an RT profile the bound is 8 - 1 = 7, so all eight are
        ' listed. Otherwise it is 8 - 3 = 5, which leaves out Hour of Week and Hour of Day.
        For i = 0 To anPeriod.Length - TIIf(goProfile.IsRTProfile, 1, 3)
            Me.cmbPeriod.Items.Add(New ListItem(anPeriod(i), asPeriod(i)))
            ' Without authorization there is no Auto entry, so item index equals i. The loop stops
            ' after i = 1, offering only Quarter of Year and Month of Year.
            If Not goSecurity.AuthorizedSeasonality2 Then
                'choose period for unauthorized user (only the first one)
                If nSelectPeriod = anPeriod(i) Then
                    Me.cmbPeriod.SelectedIndex = i
                End If
                If i >= 1 Then
                    Exit For
                End If
            Else
                ' When Auto is on, the Auto entry selected above is kept and the saved period is
                ' not selected.
                If Not bAutoPeriod AndAlso nSelectPeriod = anPeriod(i) Then
                    Me.cmbPeriod.SelectedIndex = i + 1
                End If
            End If
        Next i
        ' This is the fallback when the saved period is not among the listed entries, for example
        ' Week of Year for an unauthorized user. It selects Auto for authorized users and Quarter
        ' of Year for everyone else.
        If Me.cmbPeriod.SelectedIndex < 0 Then
            Me.cmbPeriod.SelectedIndex = 0
        End If
    End Sub
    ''' <summary>
    ''' Validate parameters values
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ValidateData() As Boolean
        ' The trimmed text is written back into the box, so ShowUI's comparison and CSng both see
        ' the trimmed value.
        txtThresholdAvg.Text = txtThresholdAvg.Text.Trim
        ' Only numeric form is checked; there is no range check, so negative or zero thresholds
        ' pass.
        If Not IsNumeric(txtThresholdAvg.Text) Then
            MsgBox(TL("The 'Threshold for Average' value needs to be numeric!"), MsgBoxStyle.Exclamation, TL("Invalid Threshold value"))
            Return False
        End If
        txtThresholdDirectional.Text = txtThresholdDirectional.Text.Trim
        If Not IsNumeric(txtThresholdDirectional.Text) Then
            MsgBox(TL("The 'Threshold for Directional' value needs to be numeric!"), MsgBoxStyle.Exclamation, TL("Invalid Threshold value"))
            Return False
        End If
        ' The end must be strictly later than the start; equal dates are rejected.
        If dtpFrom.Value >= dtpTo.Value Then
            MsgBox(TL("The 'Start Date' Needs to be less than 'End Date'!"), MsgBoxStyle.Exclamation, TL("Invalid Start-End Year range"))
            Return False
        End If
        ' Only the year of the start date is tested, so any date in 1971 is accepted.
        If dtpFrom.Value.Year < 1971 Then
            MsgBox(TL("'Start Date' cannot be before 1971!"), MsgBoxStyle.Exclamation, TL("Invalid Start Year"))
            Return False
        End If
        Return True
    End Function
    'Color edit routine
    Private Sub EditColor(ByVal oLabel As Label)
        ' The picker opens on the label's current color. Cancelling it leaves the label unchanged.
        ColorDialog1.Color = oLabel.BackColor
        If ColorDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            oLabel.BackColor = ColorDialog1.Color
            ' Refresh repaints the label at once, so the new color shows while the settings dialog
            ' is still open.
            oLabel.Refresh()
            ' The custom colors are saved as soon as a pick is accepted, so they are kept even if
            ' the settings dialog is later cancelled.
            goGlobals.goIni.SaveColorDialogCustomColors(ColorDialog1)
        End If
    End Sub
    ''' <summary>
    ''' Sets every caption and tooltip through TL. The period names added in InitializePeriods are
    ''' not passed through it.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Seasonality Settings")
        Me.fraThreshold.Text = TL("Threshold Settings")
        Me.lblThresholdAvg.Text = TL("Average Threshold value:")
        Me.lblThresholdDirectional.Text = TL("Directional Threshold value:")
        Me.fraColorSettings.Text = TL("Color Settings")
        Me.lblUp.Text = TL("Up:")
        Me.lblDown.Text = TL("Down:")
        Me.lblBelow.Text = TL("Below Threshold")
        Me.lblAbove.Text = TL("Above Threshold")
        Me.cmdOK.Text = TL("&OK")
        Me.cmdCancel.Text = TL("&Cancel")
        Me.fraRange.Text = TL("Analysis Range")
        Me.lblYearStart.Text = TL("From:")
        Me.lblYearEnd.Text = TL("To:")
        Me.fraStatistics.Text = TL("Statistics")
        Me.chkStats.Text = TL("Display Statistics")

        ToolTip1.SetToolTip(Me.txtThresholdAvg, TL("Enter a threshold value, to be used to determine the color for monthly/quarterly averages."))
        ToolTip1.SetToolTip(Me.txtThresholdDirectional, TL("Enter a threshold value, to be used to determine the color for monthly/quarterly direction."))
        ToolTip1.SetToolTip(Me.cmdColorUpAbove, TL("Select the color to use for positive values, exceeding the specified threshold value."))
        ToolTip1.SetToolTip(Me.cmdColorUp, TL("Select the color to use for positive values."))
        ToolTip1.SetToolTip(Me.cmdColorDown, TL("Select the color to use for negative values."))
        ToolTip1.SetToolTip(Me.cmdColorDownBelow, TL("Select the color to use for negative values, exceeding the specified threshold value."))
        ToolTip1.SetToolTip(Me.dtpFrom, TL("Specify the starting date of the seasonality analysis."))
        ToolTip1.SetToolTip(Me.dtpTo, TL("Specify the ending date of the seasonality analysis."))
        ToolTip1.SetToolTip(Me.chkStats, TL("Select whether statistics are displayed in the grid."))
        ToolTip1.SetToolTip(Me.cmdOK, TL("Accept the changes."))
        ToolTip1.SetToolTip(Me.cmdCancel, TL("Cancel the changes."))
    End Sub
End Class
