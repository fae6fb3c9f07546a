' Dialog for defining one new chart period and the number of bars to load. The period is either
' time based (minute, daily, weekly, monthly, ticks) or calculated from a base timeframe (price
' break, Heikin Ashi, range, volume, Renko, point and figure). A caller first calls Initialize
' with the data mode and the existing periods, which fills the base-timeframe and unit combos. It
' then calls GetPeriod, which shows the form modally and, after OK, fills the caller's CPeriod and
' returns the bar count and vote flag. The option-button and combo handlers keep enabled controls,
' default values and the base-timeframe list in step with the chosen type, mostly through UpdateUI
' and InitializeBasePeriodCombo. The fields mbRT, mbStrategyWizard and maoPeriods carry the mode
' and the period list from Initialize into those handlers.
Option Strict On
Option Explicit On
Imports ZenveLor

'''<summary>Form for inputing a new data periodicity</summary>
<ComClass("A1054F5E-D5B4-42E9-88CA-E8DE9C6801FA", "C58A3978-06E8-4007-9BC9-56B2CA788827", "9EA63B09-084F-4C7D-B112-7EF7394256C1")> _
Public Class frmDataPeriodsAdd
    Inherits frmBase

    ''' <summary>
    ''' True when the form works in real-time mode. It starts as the inverse of the end-of-day flag
    ''' and is forced True when the profile is in real-time mode. It controls whether the minute,
    ''' tick and update-on controls are shown and whether a tick base is offered. The handlers in
    ''' this class only ever set it to True and never lower it.
    ''' </summary>
    Private mbRT As Boolean
    ''' <summary>
    ''' Period list passed to Initialize, kept so the option handlers can rebuild the base-timeframe
    ''' combo each time a calculated type is toggled. Assigning an array stores a reference, so the
    ''' form sees the caller's array rather than a snapshot.
    ''' </summary>
    Private maoPeriods() As CPeriod
    ''' <summary>
    ''' When True, txtNumBars keeps the 5000 set during initialization instead of being reset by
    ''' UpdateUI or by the base-timeframe handler.
    ''' </summary>
    Private mbStrategyWizard As Boolean

    '''<summary>Initializes instance of class before loading data</summary>
    'used for strategy wizard
    Public Sub Initialize(ByVal bEODData As Boolean, _
                          ByVal bStrategyWizard As Boolean, _
                          ByRef aoAllPeriods() As CPeriod)
        ' Handed to the exception filter and then appended to the logged stack text under the
        ' native-exception heading. The same wrapper pattern surrounds every entry point and event
        ' handler in the class.
        Dim sNativeErrDesc As String = String.Empty

        Try
            ' Must run before GetPeriod. The calculated types in GetPeriod read BaseTimeframe,
            ' which needs the base combo filled here, and the option handlers need maoPeriods.
            InitializeEx(bEODData, bStrategyWizard, aoAllPeriods)
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDesc)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
        End Try
    End Sub

    '''<summary>Sets up the controls for the data mode and the available periods</summary>
    Private Sub InitializeEx(ByVal bEODData As Boolean, _
                             ByVal bStrategyWizard As Boolean, _
                             ByRef aoAllPeriods() As CPeriod)

        ' End-of-day data means not real time. A real-time profile then overrides the argument:
        ' bEODData = True under a real-time profile still ends with mbRT = True.
        mbRT = Not bEODData
        mbStrategyWizard = bStrategyWizard

        If Not goProfile Is Nothing Then
            If goProfile.ProfileMode = enuProfileMode.enuRT Then
                mbRT = True
            End If
        End If

        ' Stored before the combo is built and before any option is checked below, because
        ' checking an option raises handlers that rebuild the combo from this field.
        maoPeriods = aoAllPeriods
        ' The first build has no tick base. Only the range, volume, Renko and point-and-figure
        ' handlers rebuild with ticks, and only in real-time mode. Setting SelectedIndex inside
        ' raises cmbBasedOnTimeframe_SelectedIndexChanged, which outside the wizard copies the
        ' base's MinRecs into txtNumBars.
        InitializeBasePeriodCombo(aoAllPeriods, False)

        ' An empty combo means no non-calculated period exists to derive from, so the calculated
        ' bar types that need a base are disabled. BaseTimeframe would otherwise index an empty
        ' list.
        If cmbBasedOnTimeframe.Items.Count = 0 Then
            optRangeBar.Enabled = False
            optRenko.Enabled = False
            optVolumeBased.Enabled = False
            optPriceBreak.Enabled = False
            optPointAndFigure.Enabled = False
        End If

        ' Each fill sets SelectedIndex to 0 (ATR, or Avg Vol for volume). That raises the matching
        ' SelectedIndexChanged handler, which enables that type's periods box before the form is
        ' shown.
        InitializeParamTypeCombo(cmbRenkoParamType)
        InitializeParamTypeCombo(cmbRangeParamType)
        InitializeParamTypeCombo(cmbPointAndFigureParamType)
        InitializeParamTypeVolumeCombo(cmbVolumeBasedParamType)
        ' The update-on-ticks or full-bars choice is offered only for real-time data.
        lblUpdateOn.Visible = mbRT
        optUpdateOnTicks.Visible = mbRT
        optUpdateOnFullBars.Visible = mbRT


        ' Checking an option raises its CheckedChanged handler, which calls UpdateUI. UpdateUI
        ' enables the matching compression box and, outside the wizard, sets the default bar
        ' count: 500 for minute, 250 for daily.
        If mbRT = True Then
            optMinute.Checked = True
        Else
            optDaily.Checked = True
        End If

        chkVote.Visible = Not mbStrategyWizard

        ' Runs after the option is checked so this value is the last one written. Both UpdateUI
        ' and the base-combo handler skip txtNumBars in wizard mode, so 5000 survives until the
        ' user edits it.
        If mbStrategyWizard = True Then
            txtNumBars.Text = CStr(5000)
        End If

        ' Heikin Ashi is made visible in every mode, and the assignment that follows leaves the
        ' vote checkbox hidden whatever the wizard flag set above.
        optHeikinAshi.Visible = True
        chkVote.Visible = False
    End Sub


    '''<summary>Returns true if user clicks ok false otherwise.</summary>
    Public Function GetPeriod(ByVal oPeriod As CPeriod, _
                              ByVal bEODData As Boolean, _
                              ByRef nNumBars As Integer, _
                              ByRef bVote As Boolean) As Boolean

        Dim sNativeErrDesc As String = String.Empty

        ' Shows the dialog and, on OK, writes the chosen definition into oPeriod through
        ' Initialize(periodicity, compression, base periodicity, base compression, parameter
        ' string). nNumBars and bVote are set only on success. Returns False on cancel, and also
        ' when an exception is handled here, because the function then reaches its end without a
        ' Return.
        Try
            ' Recomputed from this call's own flag, so the minute and tick controls match this
            ' call even if Initialize received a different mode. A real-time profile still forces
            ' real time.
            mbRT = Not (bEODData)
            If Not goProfile Is Nothing Then
                If goProfile.ProfileMode = enuProfileMode.enuRT Then
                    mbRT = True
                End If
            End If
            ' Minute and tick periods are offered only for real-time data, so their buttons, boxes
            ' and labels are hidden otherwise.
            lblMinutes.Visible = mbRT
            optMinute.Visible = mbRT
            txtMinCompression.Visible = mbRT

            optTicks.Visible = mbRT
            txtNumTicks.Visible = mbRT
            lblNumTicks.Visible = mbRT


            'Show the form modally
            Dim bOK As Boolean
            ' Restores the saved position, with (100,100) and the current size as the fallback,
            ' before ShowDialog blocks until the form is dismissed.
            goGlobals.goIni.RestoreFormPosition(Me, New Point(100, 100), Me.Size)
            ' cmdOK sets DialogResult to OK only after ValidData passes. OK here therefore means
            ' every field the checked type needs has already been tested as numeric and in range,
            ' which the conversions below depend on.
            bOK = (Me.ShowDialog = Windows.Forms.DialogResult.OK)

            ' The position is saved whether the user confirmed or cancelled.
            goGlobals.goIni.SaveFormPosition(Me)

            If Not bOK Then
                Return False
            End If

            ' Select Case True runs the first Case whose option is checked, in the order listed.
            Select Case True
                Case optDaily.Checked
                    ' Time-based types give the period and its base the same periodicity and
                    ' compression. For example, 3 typed in the day box gives Daily/3 built on
                    ' Daily/3 with no parameter string.
                    oPeriod.Initialize(enuPeriodicity.enuPeriodDaily, _
                                       CShort(txtDayCompression.Text), _
                                       enuPeriodicity.enuPeriodDaily, _
                                       CShort(txtDayCompression.Text), _
                                       "")
                Case optWeekly.Checked
                    oPeriod.Initialize(enuPeriodicity.enuPeriodWeekly, _
                                         CShort(txtWeekCompression.Text), _
                                         enuPeriodicity.enuPeriodWeekly, _
                                         CShort(txtWeekCompression.Text), _
                                         "")
                ' Monthly uses compression 1 for both period and base; no compression box is read
                ' for it.
                Case optMonthly.Checked
                    oPeriod.Initialize(enuPeriodicity.enuPeriodMonthly, _
                                         1, _
                                         enuPeriodicity.enuPeriodMonthly, _
                                         1, _
                                         "")
                Case optMinute.Checked
                    oPeriod.Initialize(enuPeriodicity.enuPeriodMinutes, _
                                               CShort(txtMinCompression.Text), _
                                               enuPeriodicity.enuPeriodMinutes, _
                                               CShort(txtMinCompression.Text), _
                                               "")
                ' Price break and Heikin Ashi pack the base periodicity and compression into their
                ' own compression with CPeriod.CodeCompression. They also store the base as is and
                ' pass an empty parameter string.
                Case optPriceBreak.Checked
                    'Base periodicity/compression should be used for BasedOn Timeframe
                    'Periodicity/Compression is fixed at Calculated
                    oPeriod.Initialize(enuPeriodicity.enuPeriodThreeLineBreak, _
                                       CPeriod.CodeCompression(Me.BaseTimeframe.Periodicity, Me.BaseTimeframe.Compression), _
                                       Me.BaseTimeframe.Periodicity, _
                                       Me.BaseTimeframe.Compression, _
                                       "")
                Case optHeikinAshi.Checked
                    oPeriod.Initialize(enuPeriodicity.enuPeriodHeikinAshi, _
                                       CPeriod.CodeCompression(Me.BaseTimeframe.Periodicity, Me.BaseTimeframe.Compression), _
                                       Me.BaseTimeframe.Periodicity, _
                                       Me.BaseTimeframe.Compression, _
                                       "")
                ' The tick count typed by the user becomes the compression, and the base is fixed
                ' at 1 minute.
                Case optTicks.Checked
                    oPeriod.Initialize(enuPeriodicity.enuPeriodTicks, _
                                               CShort(txtNumTicks.Text), _
                                               enuPeriodicity.enuPeriodMinutes, _
                                               1, _
                                               "")

                ' The range, volume, Renko and point-and-figure types encode unit and size into
                ' the compression through the form's CodeCompression. The value, unit, ATR
                ' periods, extra parameter and update-on-ticks flag go into the parameter string.
                ' The base comes from the selected base timeframe.
                Case optRangeBar.Checked
                    oPeriod.Initialize(enuPeriodicity.enuPeriodRange, _
                        CodeCompression(cmbRangeParamType, CSng(txtParamRange.Text), False), _
                        BaseTimeframe.Periodicity, BaseTimeframe.Compression, _
                        GetParamTypeParameters(txtParamRange, cmbRangeParamType, txtRangeATRPeriods, Nothing, optUpdateOnTicks))

                ' Volume passes True for bPointsAsOne, so with the Shares unit the compression is
                ' 1 and the share count appears only in the parameter string.
                Case optVolumeBased.Checked
                    oPeriod.Initialize(enuPeriodicity.enuPeriodVolume, _
                        CodeCompression(cmbVolumeBasedParamType, CSng(txtParamVolumeBased.Text), True), BaseTimeframe.Periodicity, BaseTimeframe.Compression, _
                        GetParamTypeParameters(txtParamVolumeBased, cmbVolumeBasedParamType, txtVolumeBasedPeriods, Nothing, optUpdateOnTicks))
                Case optRenko.Checked
                    oPeriod.Initialize(enuPeriodicity.enuPeriodRenko, _
                        CodeCompression(cmbRenkoParamType, CSng(txtParamRenko.Text), False), BaseTimeframe.Periodicity, BaseTimeframe.Compression, _
                        GetParamTypeParameters(txtParamRenko, cmbRenkoParamType, txtRenkoATRPeriods, Nothing, optUpdateOnTicks))
                ' Point and figure is the only type that passes a fourth box, txtReversalBoxes, as
                ' the extra parameter; the others pass Nothing, which becomes 0.
                Case optPointAndFigure.Checked
                    oPeriod.Initialize(enuPeriodicity.enuPeriodPointAndFigure, _
                        CodeCompression(cmbPointAndFigureParamType, CSng(txtParamPointAndFigure.Text), False), BaseTimeframe.Periodicity, BaseTimeframe.Compression, _
                        GetParamTypeParameters(txtParamPointAndFigure, cmbPointAndFigureParamType, txtPointAndFigureATRPeriods, txtReversalBoxes, optUpdateOnTicks))

                ' ValidData rejects the case where no option is checked, so this throw is reached
                ' only for a checked option that has no Case above.
                Case Else
                    Throw New ApplicationException("Timeframe not yet supported")
            End Select

            ' Already confirmed numeric and within the bar limits by ValidData before the dialog
            ' returned OK.
            nNumBars = CInt(txtNumBars.Text)
            bVote = chkVote.Checked
            Return True

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDesc)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
        End Try
    End Function

    ''' <summary>
    ''' If ValidData fails, it has already shown its message and the dialog stays open for
    ''' correction. Otherwise setting DialogResult ends ShowDialog in GetPeriod.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click

        Dim sNativeErrDesc As String = String.Empty

        Try
            If ValidData() = False Then Return
            Me.DialogResult = Windows.Forms.DialogResult.OK
            ' The form is hidden, not disposed, so GetPeriod can still read its controls after
            ' ShowDialog returns.
            Me.Hide()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDesc)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, True)
        End Try
    End Sub

    ''' <summary>
    ''' CheckedChanged fires both when a button becomes checked and when it becomes unchecked. The
    ''' Checked test makes UpdateUI run only for the newly chosen type.
    ''' </summary>
    Private Sub optDaily_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optDaily.CheckedChanged

        Dim sNativeErrDesc As String = String.Empty

        Try
            If optDaily.Checked = True Then
                UpdateUI(enuPeriodicity.enuPeriodDaily)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDesc)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, True)
        End Try
    End Sub

    Private Sub optWeekly_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optWeekly.CheckedChanged

        Dim sNativeErrDesc As String = String.Empty

        Try
            If optWeekly.Checked = True Then
                UpdateUI(enuPeriodicity.enuPeriodWeekly)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDesc)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, True)
        End Try
    End Sub

    Private Sub optMonthly_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optMonthly.CheckedChanged

        Dim sNativeErrDesc As String = String.Empty

        Try
            If optMonthly.Checked = True Then
                UpdateUI(enuPeriodicity.enuPeriodMonthly)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDesc)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, True)
        End Try
    End Sub

    Private Sub optMinute_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optMinute.CheckedChanged

        Dim sNativeErrDesc As String = String.Empty

        Try
            If optMinute.Checked = True Then
                UpdateUI(enuPeriodicity.enuPeriodMinutes)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDesc)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, True)
        End Try
    End Sub
    ''' <summary>
    ''' The base list is rebuilt without a tick base on both transitions, including when price break
    ''' is being unchecked. Rebuilding clears the list and resets the selection, so any base the
    ''' user picked earlier is replaced.
    ''' </summary>
    Private Sub optPriceBreak_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optPriceBreak.CheckedChanged

        Dim sNativeErrDesc As String = String.Empty

        Try
            InitializeBasePeriodCombo(maoPeriods, False)

            If optPriceBreak.Checked = True Then
                UpdateUI(enuPeriodicity.enuPeriodThreeLineBreak)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDesc)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, True)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the CheckedChanged events of both range and point and figure. For point and figure
    ''' it only rebuilds the combo, because UpdateUI here is tied to optRangeBar;
    ''' optPointAndFigure_CheckedChanged also receives that event and calls UpdateUI itself.
    ''' </summary>
    Private Sub optRangeBar_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optRangeBar.CheckedChanged, optPointAndFigure.CheckedChanged

        Dim sNativeErrDesc As String = String.Empty

        Try
            ' Re-reads the profile so a real-time profile always adds the tick base. This can set
            ' mbRT to True but never clears it, so a real-time state from earlier calls carries
            ' over.
            If Not goProfile Is Nothing Then
                If goProfile.ProfileMode = enuProfileMode.enuRT Then
                    mbRT = True
                End If
            End If
            ' Passing mbRT as bIncludeTicks puts a tick base at the top of the list. It is
            ' selected only when no other base exists.
            InitializeBasePeriodCombo(maoPeriods, mbRT)

            If optRangeBar.Checked = True Then
                UpdateUI(enuPeriodicity.enuPeriodRange)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDesc)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as the range handler: check the profile, rebuild the base list with ticks in
    ''' real-time mode, then update the controls when volume is the chosen type.
    ''' </summary>
    Private Sub optVolumeBased_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optVolumeBased.CheckedChanged
        Dim sNativeErrDesc As String = String.Empty

        Try
            If Not goProfile Is Nothing Then
                If goProfile.ProfileMode = enuProfileMode.enuRT Then
                    mbRT = True
                End If
            End If
            InitializeBasePeriodCombo(maoPeriods, mbRT)

            If optVolumeBased.Checked = True Then
                UpdateUI(enuPeriodicity.enuPeriodVolume)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDesc)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, True)
        End Try
    End Sub

    ''' <summary>
    ''' Renko follows the range pattern: a tick base in real-time mode, then UpdateUI only when
    ''' Renko is newly checked.
    ''' </summary>
    Private Sub optRenko_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optRenko.CheckedChanged

        Dim sNativeErrDesc As String = String.Empty

        Try
            If Not goProfile Is Nothing Then
                If goProfile.ProfileMode = enuProfileMode.enuRT Then
                    mbRT = True
                End If
            End If
            InitializeBasePeriodCombo(maoPeriods, mbRT)

            If optRenko.Checked = True Then
                UpdateUI(enuPeriodicity.enuPeriodRenko)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDesc)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, True)
        End Try
    End Sub

    ''' <summary>
    ''' Heikin Ashi, like price break, never offers a tick base, whatever the data mode.
    ''' </summary>
    Private Sub optHeikinAshi_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optHeikinAshi.CheckedChanged
        Dim sNativeErrDesc As String = String.Empty

        Try
            InitializeBasePeriodCombo(maoPeriods, False)

            If optHeikinAshi.Checked = True Then
                UpdateUI(enuPeriodicity.enuPeriodHeikinAshi)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDesc)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs in addition to the shared range handler for the same event. The combo is therefore
    ''' rebuilt twice per toggle, and UpdateUI for point and figure is called only from here.
    ''' </summary>
    Private Sub optPointAndFigure_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optPointAndFigure.CheckedChanged

        Dim sNativeErrDesc As String = String.Empty

        Try
            If Not goProfile Is Nothing Then
                If goProfile.ProfileMode = enuProfileMode.enuRT Then
                    mbRT = True
                End If
            End If
            InitializeBasePeriodCombo(maoPeriods, mbRT)

            If optPointAndFigure.Checked = True Then
                UpdateUI(enuPeriodicity.enuPeriodPointAndFigure)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDesc)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, True)
        End Try
    End Sub

    ''' <summary>
    ''' Tick periods build no base of their own, so the base combo is left untouched here.
    ''' </summary>
    Private Sub optTicks_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optTicks.CheckedChanged

        Dim sNativeErrDesc As String = String.Empty

        Try
            If optTicks.Checked = True Then
                UpdateUI(enuPeriodicity.enuPeriodTicks)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDesc)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, True)
        End Try
    End Sub

    ''' <summary>
    ''' When the base changes outside the wizard, the bar count resets to the new base's MinRecs.
    ''' For the active calculated type with a Points unit (Shares for volume), the size box also
    ''' gets a default scaled to the base. ATR and Percent values are left as typed.
    ''' </summary>
    Private Sub cmbBasedOnTimeframe_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmbBasedOnTimeframe.SelectedIndexChanged
        Dim sNativeErrDesc As String = String.Empty

        Try
            If Not mbStrategyWizard Then
                txtNumBars.Text = BaseTimeframe.MinRecs.ToString
            End If

            If optPointAndFigure.Checked Then
                ' The unit combo's ListItem.oData holds the enuPriceUnit value. CInt converts it
                ' for comparison with the enum.
                If CInt(CType(cmbPointAndFigureParamType.Items(cmbPointAndFigureParamType.SelectedIndex), ListItem).oData) = enuPriceUnit.enuPriceUnitPoints Then
                    ' Intraday bases get a finer default size: 0.1 when
                    ' CPeriod.IsIntradayPeriodicity is true for the base, 1 otherwise.
                    txtParamPointAndFigure.Text = CStr(TIIf(CPeriod.IsIntradayPeriodicity(BaseTimeframe.Periodicity), Format(0.1, ""), Format(1, "")))
                End If
            ElseIf optRangeBar.Checked Then
                If CInt(CType(cmbRangeParamType.Items(cmbRangeParamType.SelectedIndex), ListItem).oData) = enuPriceUnit.enuPriceUnitPoints Then
                    txtParamRange.Text = CStr(TIIf(CPeriod.IsIntradayPeriodicity(BaseTimeframe.Periodicity), Format(0.1, ""), Format(1, "")))
                End If
            ElseIf optRenko.Checked Then
                If CInt(CType(cmbRenkoParamType.Items(cmbRenkoParamType.SelectedIndex), ListItem).oData) = enuPriceUnit.enuPriceUnitPoints Then
                    txtParamRenko.Text = CStr(TIIf(CPeriod.IsIntradayPeriodicity(BaseTimeframe.Periodicity), Format(0.1, ""), Format(1, "")))
                End If
            ElseIf optVolumeBased.Checked Then
                If CInt(CType(cmbVolumeBasedParamType.Items(cmbVolumeBasedParamType.SelectedIndex), ListItem).oData) = enuPriceUnit.enuPriceUnitPoints Then
                    ' Volume defaults are share counts: 10000 per bar on an intraday base, 1000000
                    ' otherwise.
                    txtParamVolumeBased.Text = CStr(TIIf(CPeriod.IsIntradayPeriodicity(BaseTimeframe.Periodicity), Format(10000, ""), Format(1000000, "")))
                End If
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDesc)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, True)
        End Try
    End Sub

    ''' <summary>
    ''' ATR enables the periods box and copies txtDayCompression's background as the editable look.
    ''' Points fills in the default size for the current base and leaves the periods box as it was.
    ''' Percent disables the box and paints it with the form background.
    ''' </summary>
    Private Sub cmbRenkoParamType_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmbRenkoParamType.SelectedIndexChanged

        Dim sNativeErrDesc As String = String.Empty

        Try
            If CInt(CType(cmbRenkoParamType.Items(cmbRenkoParamType.SelectedIndex), ListItem).oData) = enuPriceUnit.enuPriceUnitATR Then
                lblRenkoPeriods.Enabled = True
                txtRenkoATRPeriods.Enabled = True
                txtRenkoATRPeriods.BackColor = txtDayCompression.BackColor

            ElseIf CInt(CType(cmbRenkoParamType.Items(cmbRenkoParamType.SelectedIndex), ListItem).oData) = enuPriceUnit.enuPriceUnitPoints Then
                ' This branch reads BaseTimeframe, so it needs a selected base. The initial
                ' SelectedIndex of 0 chooses ATR, so setting up the combos never reaches this
                ' line.
                txtParamRenko.Text = CStr(TIIf(CPeriod.IsIntradayPeriodicity(BaseTimeframe.Periodicity), Format(0.1, ""), Format(1, "")))

            Else
                lblRenkoPeriods.Enabled = False
                txtRenkoATRPeriods.Enabled = False
                txtRenkoATRPeriods.BackColor = Me.BackColor
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDesc)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same three-way rule as the Renko unit combo, applied to the point-and-figure size and
    ''' ATR-periods boxes.
    ''' </summary>
    Private Sub cmbPointAndFigureParamType_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmbPointAndFigureParamType.SelectedIndexChanged

        Dim sNativeErrDesc As String = String.Empty

        Try
            If CInt(CType(cmbPointAndFigureParamType.Items(cmbPointAndFigureParamType.SelectedIndex), ListItem).oData) = enuPriceUnit.enuPriceUnitATR Then
                lblPointAndFigurePeriods.Enabled = True
                txtPointAndFigureATRPeriods.Enabled = True
                txtPointAndFigureATRPeriods.BackColor = txtDayCompression.BackColor

            ElseIf CInt(CType(cmbPointAndFigureParamType.Items(cmbPointAndFigureParamType.SelectedIndex), ListItem).oData) = enuPriceUnit.enuPriceUnitPoints Then
                txtParamPointAndFigure.Text = CStr(TIIf(CPeriod.IsIntradayPeriodicity(BaseTimeframe.Periodicity), Format(0.1, ""), Format(1, "")))

            Else
                lblPointAndFigurePeriods.Enabled = False
                txtPointAndFigureATRPeriods.Enabled = False
                txtPointAndFigureATRPeriods.BackColor = Me.BackColor
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDesc)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same three-way rule as the Renko unit combo, applied to the range size and ATR-periods
    ''' boxes.
    ''' </summary>
    Private Sub cmbRangeParamType_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmbRangeParamType.SelectedIndexChanged

        Dim sNativeErrDesc As String = String.Empty

        Try
            If CInt(CType(cmbRangeParamType.Items(cmbRangeParamType.SelectedIndex), ListItem).oData) = enuPriceUnit.enuPriceUnitATR Then
                lblRangePeriods.Enabled = True
                txtRangeATRPeriods.Enabled = True
                txtRangeATRPeriods.BackColor = txtDayCompression.BackColor

            ElseIf CInt(CType(cmbRangeParamType.Items(cmbRangeParamType.SelectedIndex), ListItem).oData) = enuPriceUnit.enuPriceUnitPoints Then
                txtParamRange.Text = CStr(TIIf(CPeriod.IsIntradayPeriodicity(BaseTimeframe.Periodicity), Format(0.1, ""), Format(1, "")))

            Else
                lblRangePeriods.Enabled = False
                txtRangeATRPeriods.Enabled = False
                txtRangeATRPeriods.BackColor = Me.BackColor
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDesc)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, True)
        End Try
    End Sub

    ''' <summary>
    ''' Avg Vol is stored as the ATR unit, so choosing it enables the averaging-periods box. Shares
    ''' is stored as Points and resets the share count to 10000 or 1000000 depending on whether the
    ''' base is intraday.
    ''' </summary>
    Private Sub cmbVolumeBasedParamType_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmbVolumeBasedParamType.SelectedIndexChanged
        Dim sNativeErrDesc As String = String.Empty

        Try
            If CInt(CType(cmbVolumeBasedParamType.Items(cmbVolumeBasedParamType.SelectedIndex), ListItem).oData) = enuPriceUnit.enuPriceUnitATR Then
                lblVolumeBasedPeriods.Enabled = True
                txtVolumeBasedPeriods.Enabled = True
                txtVolumeBasedPeriods.BackColor = txtDayCompression.BackColor
            ElseIf CInt(CType(cmbVolumeBasedParamType.Items(cmbVolumeBasedParamType.SelectedIndex), ListItem).oData) = enuPriceUnit.enuPriceUnitPoints Then
                txtParamVolumeBased.Text = CStr(TIIf(CPeriod.IsIntradayPeriodicity(BaseTimeframe.Periodicity), Format(10000, ""), Format(1000000, "")))
            Else
                lblVolumeBasedPeriods.Enabled = False
                txtVolumeBasedPeriods.Enabled = False
                txtVolumeBasedPeriods.BackColor = Me.BackColor
            End If
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDesc)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, True)
        End Try
    End Sub

    ''' <summary>
    ''' One Leave handler for all four size boxes. It snaps a numeric entry down to a multiple of
    ''' 0.1. For example, 1.237 is 12.37 tenths, floored to 12, times 0.1, which gives 1.2.
    ''' Non-numeric text is left unchanged for ValidData to report.
    ''' </summary>
    Private Sub txtParamRange_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtParamRange.Leave, txtParamVolumeBased.Leave, txtParamPointAndFigure.Leave, txtParamRenko.Leave
        Dim sNativeErrDesc As String = String.Empty

        Try
            If IsNumeric(CType(sender, System.Windows.Forms.TextBox).Text) Then
                Dim dvalue As Double
                dvalue = CDbl(CType(sender, System.Windows.Forms.TextBox).Text)
                ' Rounding the quotient to 2 decimals before Floor absorbs binary error. 0.3 / 0.1
                ' evaluates to 2.9999999999999996, which rounds to 3, so 0.3 is kept instead of
                ' dropping to 0.2. Share counts such as 10000 are whole multiples and pass through
                ' unchanged.
                CType(sender, System.Windows.Forms.TextBox).Text = Format(System.Math.Floor(Math.Round(dvalue / 0.1, 2)) * 0.1)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDesc)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, True)
        End Try
    End Sub

    '''<summary>Update periods on screen based off of tiemeframe selected</summary>
    Private Sub UpdateUI(ByVal nPeriodicity As ZenveLor.enuPeriodicity)

        ' Aligns the form to a periodicity. Only the minute, day or week compression box matching
        ' the type is enabled. The bar label and default count follow the type. The base and
        ' update-on controls are enabled only for calculated types.
        txtMinCompression.Enabled = (nPeriodicity = ZenveLor.enuPeriodicity.enuPeriodMinutes)
        lblMinutes.Enabled = txtMinCompression.Enabled

        txtDayCompression.Enabled = (nPeriodicity = ZenveLor.enuPeriodicity.enuPeriodDaily)
        lblDays.Enabled = txtDayCompression.Enabled

        txtWeekCompression.Enabled = (nPeriodicity = ZenveLor.enuPeriodicity.enuPeriodWeekly)
        lblWeeks.Enabled = txtWeekCompression.Enabled

        If nPeriodicity = enuPeriodicity.enuPeriodMinutes Then
            ' Only the minute box gets an explicit white background when enabled. The day and week
            ' boxes keep whatever colour they already have.
            Me.txtMinCompression.BackColor = System.Drawing.Color.White
        Else
            txtMinCompression.BackColor = Me.BackColor
        End If

        lblNumBars.Enabled = True
        chkVote.Enabled = True

        ' Calculated types treat the count as a ceiling, while time-based types treat it as the
        ' number to load; only the label wording changes here.
        If CPeriod.IsCalculated(nPeriodicity) Then
            lblNumBars.Text = TL("Maximum number of bars:")
        Else
            lblNumBars.Text = TL("Number of bars to load:")
        End If

        ' The first matching Case wins, so Daily gets 250 even though Daily also appears in the
        ' longer list. Monthly gets 15, ticks and minutes 500. The calculated types copy the
        ' selected base's MinRecs, which needs a base selected.
        If Not mbStrategyWizard Then
            Select Case nPeriodicity
                Case ZenveLor.enuPeriodicity.enuPeriodDaily : txtNumBars.Text = "250"
                Case ZenveLor.enuPeriodicity.enuPeriodWeekly : txtNumBars.Text = "50"
                Case ZenveLor.enuPeriodicity.enuPeriodMonthly : txtNumBars.Text = "15"
                Case ZenveLor.enuPeriodicity.enuPeriodMinutes : txtNumBars.Text = "500"
                Case ZenveLor.enuPeriodicity.enuPeriodRange, ZenveLor.enuPeriodicity.enuPeriodPointAndFigure, ZenveLor.enuPeriodicity.enuPeriodRenko, ZenveLor.enuPeriodicity.enuPeriodVolume, ZenveLor.enuPeriodicity.enuPeriodInvalid, ZenveLor.enuPeriodicity.enuPeriodDaily, ZenveLor.enuPeriodicity.enuPeriodThreeLineBreak, ZenveLor.enuPeriodicity.enuPeriodHeikinAshi : txtNumBars.Text = BaseTimeframe.MinRecs.ToString
                Case ZenveLor.enuPeriodicity.enuPeriodTicks : txtNumBars.Text = "500"
            End Select
        End If
        ' The base combo is usable only for calculated types. Update-on further excludes price
        ' break and Heikin Ashi: Renko enables the tick or full-bar choice, Heikin Ashi does not.
        lblBasedOn.Enabled = CPeriod.IsCalculated(nPeriodicity)
        cmbBasedOnTimeframe.Enabled = lblBasedOn.Enabled
        lblUpdateOn.Enabled = nPeriodicity <> enuPeriodicity.enuPeriodThreeLineBreak AndAlso nPeriodicity <> enuPeriodicity.enuPeriodHeikinAshi AndAlso lblBasedOn.Enabled
        optUpdateOnTicks.Enabled = lblUpdateOn.Enabled
        optUpdateOnFullBars.Enabled = lblUpdateOn.Enabled
    End Sub

    '''<summary>Returns true if data on screen is valid. User prompted if invalid data found</summary>
    Private Function ValidData() As Boolean
        ' Runs on OK. It first requires a type, then checks only the fields of the checked type,
        ' then tests the bar count against the limit for the type's underlying time base, then
        ' applies the fixed caps. Each failure shows one message box and returns False, so the
        ' user sees one problem at a time.
        Dim sMsg As String
        Dim nCompression1 As Short
        Dim nNumBars As Integer
        Dim nMaxNumBarsAllowed As Integer
        ' Temporary period used only for the bar-count limit; the caller's CPeriod is not touched
        ' here.
        Dim oPeriod As New CPeriod
        Dim asMsgParms() As Object

        ' All eleven types are tested; having none checked is rejected before any field is read.
        If optMonthly.Checked = False _
                And optWeekly.Checked = False _
                And optDaily.Checked = False _
                And optMinute.Checked = False _
                And optTicks.Checked = False _
                And optPriceBreak.Checked = False _
                And optRangeBar.Checked = False _
                And optRenko.Checked = False _
                And optVolumeBased.Checked = False _
                And optPointAndFigure.Checked = False _
                And optHeikinAshi.Checked = False Then
            MsgBox(TL("Please select a type of period to add"), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))
            Return False
        End If

        ' Minute, daily and weekly compressions must be numeric and between 1 and 1000 inclusive.
        ' For example, 0 and 1001 are rejected, while 1000 passes.
        If optMinute.Checked Then
            If Not IsNumeric(txtMinCompression.Text) Then
                sMsg = "'%1' is not a valid compression. Please enter a numeric value for the compression."
                ReDim asMsgParms(0)
                asMsgParms(0) = txtMinCompression.Text
                MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

                Return False
            End If
            ' IsNumeric comes first so text like "abc" is reported with a message rather than
            ' raising a conversion exception in CShort.
            nCompression1 = CShort(txtMinCompression.Text)
            If nCompression1 < 1 Or nCompression1 > 1000 Then
                sMsg = "'%1' is not a valid compression. Please enter a number between 1 and 999."
                ReDim asMsgParms(0)
                asMsgParms(0) = txtMinCompression.Text
                MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

                Return False
            End If
        ElseIf optDaily.Checked Then
            If Not IsNumeric(txtDayCompression.Text) Then
                sMsg = "'%1' is not a valid compression. Please enter a numeric value for the compression."
                ReDim asMsgParms(0)
                asMsgParms(0) = txtDayCompression.Text
                MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

                Return False
            End If
            nCompression1 = CShort(txtDayCompression.Text)
            If nCompression1 < 1 Or nCompression1 > 1000 Then
                sMsg = "'%1' is not a valid compression. Please enter a number between 1 and 100."
                ReDim asMsgParms(0)
                asMsgParms(0) = txtDayCompression.Text
                MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

                Return False
            End If
        ElseIf optWeekly.Checked Then
            If Not IsNumeric(txtWeekCompression.Text) Then
                sMsg = "'%1' is not a valid compression. Please enter a numeric value for the compression."
                ReDim asMsgParms(0)
                asMsgParms(0) = txtWeekCompression.Text
                MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

                Return False
            End If
            nCompression1 = CShort(txtWeekCompression.Text)
            If nCompression1 < 1 Or nCompression1 > 1000 Then
                sMsg = "'%1' is not a valid compression. Please enter a number between 1 and 10."
                ReDim asMsgParms(0)
                asMsgParms(0) = txtWeekCompression.Text
                MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

                Return False
            End If
        ElseIf optTicks.Checked Then

            ' The tick count must be above 0 and at most 10000. It is tested as a Single, so a
            ' fractional entry such as 2.5 passes this check.
            If Not IsNumeric(txtNumTicks.Text) Then
                sMsg = "'%1' is not a valid number of ticks. Please enter a numeric value for the number of ticks."
                ReDim asMsgParms(0)
                asMsgParms(0) = txtNumTicks.Text
                MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

                Return False
            End If
            If CSng(txtNumTicks.Text) > 10000 Or CSng(txtNumTicks.Text) <= 0 Then
                sMsg = "'%1' is not a valid number of ticks. Please enter a numeric value between 0 and 10000."
                ReDim asMsgParms(0)
                asMsgParms(0) = txtNumTicks.Text
                MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

                Return False
            End If
        ElseIf optVolumeBased.Checked Then
            ' For volume, the share value only has to be positive, with no upper bound. The
            ' averaging periods must be in (0, 1000] and are checked even when Shares is chosen
            ' and that box is disabled.
            If Not IsNumeric(txtParamVolumeBased.Text) Then
                sMsg = "'%1' is not a valid number of shares. Please enter a numeric value for the number of shares."
                ReDim asMsgParms(0)
                asMsgParms(0) = txtParamVolumeBased.Text
                MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

                Return False
            End If
            If CSng(txtParamVolumeBased.Text) <= 0 Then
                sMsg = "'%1' is not a valid number of shares. Please enter a numeric value between 0 and 1000."
                ReDim asMsgParms(0)
                asMsgParms(0) = txtParamVolumeBased.Text
                MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

                Return False
            End If
            If Not IsNumeric(txtVolumeBasedPeriods.Text) Then
                sMsg = "'%1' is not a valid number for Volume Average periods. Please enter a numeric value."
                ReDim asMsgParms(1)
                asMsgParms(0) = txtVolumeBasedPeriods.Text
                asMsgParms(1) = cmbVolumeBasedParamType.Text
                MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

                Return False
            End If
            If CSng(txtVolumeBasedPeriods.Text) > 1000 Or CSng(txtVolumeBasedPeriods.Text) <= 0 Then
                sMsg = "'%1' is not a valid number for Volume ATR periods. Please enter a positive number"
                ReDim asMsgParms(0)
                asMsgParms(0) = txtVolumeBasedPeriods.Text
                MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

                Return False
            End If
        ElseIf optRenko.Checked Then
            ' Renko size must be in (0, 1000]. The ATR periods must also be in (0, 1000] whatever
            ' unit is selected, so a disabled periods box still needs a valid number.
            If Not IsNumeric(txtParamRenko.Text) Then
                sMsg = "'%1' is not a valid number for Renko %2. Please enter a numeric value."
                ReDim asMsgParms(1)
                asMsgParms(0) = txtParamRenko.Text
                asMsgParms(1) = cmbRenkoParamType.Text
                MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

                Return False
            End If
            If CSng(txtParamRenko.Text) > 1000 Or CSng(txtParamRenko.Text) <= 0 Then
                sMsg = "'%1' is not a valid number of shares. Please enter a numeric value between 0 and 1000."
                ReDim asMsgParms(0)
                asMsgParms(0) = txtParamRenko.Text
                MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

                Return False
            End If
            If Not IsNumeric(txtRenkoATRPeriods.Text) Then
                sMsg = "'%1' is not a valid number for Renko ATR periods. Please enter a numeric value."
                ReDim asMsgParms(0)
                asMsgParms(0) = txtRenkoATRPeriods.Text
                MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

                Return False
            End If

            If CSng(txtRenkoATRPeriods.Text) > 1000 Or CSng(txtRenkoATRPeriods.Text) <= 0 Then
                sMsg = "'%1' is not a valid number for Renko ATR periods. Please enter a positive number"
                ReDim asMsgParms(0)
                asMsgParms(0) = txtRenkoATRPeriods.Text
                MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

                Return False
            End If
        ElseIf optPointAndFigure.Checked Then
            ' Point and figure checks the size, ATR periods and reversal boxes, each against (0,
            ' 1000]. The periods and reversal boxes are checked whatever unit is selected.
            If Not IsNumeric(txtParamPointAndFigure.Text) Then
                sMsg = "'%1' is not a valid number for Point & Figure %2. Please enter a numeric value."
                ReDim asMsgParms(1)
                asMsgParms(0) = txtParamPointAndFigure.Text
                asMsgParms(1) = cmbPointAndFigureParamType.Text
                MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

                Return False
            End If
            If CSng(txtParamPointAndFigure.Text) > 1000 Or CSng(txtParamPointAndFigure.Text) <= 0 Then
                sMsg = "'%1' is not a valid number for Point & Figure. Please enter a numeric value between 0 and 1000."
                ReDim asMsgParms(0)
                asMsgParms(0) = txtParamPointAndFigure.Text
                MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

                Return False
            End If
            If Not IsNumeric(txtPointAndFigureATRPeriods.Text) Then
                sMsg = "'%1' is not a valid number for Point & Figure ATR periods. Please enter a numeric value."
                ReDim asMsgParms(0)
                asMsgParms(0) = txtPointAndFigureATRPeriods.Text
                MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

                Return False
            End If

            If CSng(txtPointAndFigureATRPeriods.Text) > 1000 Or CSng(txtPointAndFigureATRPeriods.Text) <= 0 Then
                sMsg = "'%1' is not a valid number for Point & Figure ATR periods. Please enter a positive number"
                ReDim asMsgParms(0)
                asMsgParms(0) = txtPointAndFigureATRPeriods.Text
                MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

                Return False
            End If
            If Not IsNumeric(txtReversalBoxes.Text) Then
                sMsg = "'%1' is not a valid number for Point & Figure ATR reversal boxes. Please enter a numeric value."
                ReDim asMsgParms(0)
                asMsgParms(0) = txtReversalBoxes.Text
                MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

                Return False
            End If
            If CSng(txtReversalBoxes.Text) > 1000 Or CSng(txtReversalBoxes.Text) <= 0 Then
                sMsg = "'%1' is not a valid number for Point & Figure ATR reversal boxes. Please enter a positive number"
                ReDim asMsgParms(0)
                asMsgParms(0) = txtReversalBoxes.Text
                MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

                Return False
            End If
        ElseIf optRangeBar.Checked Then
            ' Range checks the size and ATR periods against (0, 1000]. For example, 1000 passes
            ' and 1000.5 fails, since the comparison is on the Single value.
            If Not IsNumeric(txtParamRange.Text) Then
                sMsg = "'%1' is not a valid number for Range %2. Please enter a numeric value."
                ReDim asMsgParms(1)
                asMsgParms(0) = txtParamRange.Text
                asMsgParms(1) = cmbRangeParamType.Text
                MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

                Return False
            End If
            If CSng(txtParamRange.Text) > 1000 Or CSng(txtParamRange.Text) <= 0 Then
                sMsg = "'%1' is not a valid range. Please enter a numeric value between 0 and 1000."
                ReDim asMsgParms(0)
                asMsgParms(0) = txtParamRange.Text
                MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

                Return False
            End If
            If Not IsNumeric(txtRangeATRPeriods.Text) Then
                sMsg = "'%1' is not a valid number for Range ATR periods. Please enter a numeric value."
                ReDim asMsgParms(0)
                asMsgParms(0) = txtRangeATRPeriods.Text
                MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

                Return False
            End If
            If CSng(txtRangeATRPeriods.Text) > 1000 Or CSng(txtRangeATRPeriods.Text) <= 0 Then
                sMsg = "'%1' is not a valid number for Range ATR periods. Please enter a positive number"
                ReDim asMsgParms(0)
                asMsgParms(0) = txtRangeATRPeriods.Text
                MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

                Return False
            End If
        End If

        ' Builds a period only for the bar-count check. Time-based types use their own
        ' periodicity, ticks use compression 1, and every calculated type falls to Case Else and
        ' uses the selected base. The limit is therefore that of the data underneath.
        Select Case True
            Case optDaily.Checked
                oPeriod.Initialize(enuPeriodicity.enuPeriodDaily, _
                                   CShort(txtDayCompression.Text), _
                                   enuPeriodicity.enuPeriodDaily, _
                                   CShort(txtDayCompression.Text), _
                                   "")
            Case optWeekly.Checked
                oPeriod.Initialize(enuPeriodicity.enuPeriodWeekly, _
                                     CShort(txtWeekCompression.Text), _
                                     enuPeriodicity.enuPeriodWeekly, _
                                     CShort(txtWeekCompression.Text), _
                                     "")
            Case optMonthly.Checked
                oPeriod.Initialize(enuPeriodicity.enuPeriodMonthly, _
                                     1, _
                                     enuPeriodicity.enuPeriodMonthly, _
                                     1, _
                                     "")
            Case optMinute.Checked
                oPeriod.Initialize(enuPeriodicity.enuPeriodMinutes, _
                                           CShort(txtMinCompression.Text), _
                                           enuPeriodicity.enuPeriodMinutes, _
                                           CShort(txtMinCompression.Text), _
                                           "")
            Case optTicks.Checked
                oPeriod.Initialize(enuPeriodicity.enuPeriodTicks, _
                                           1, _
                                           enuPeriodicity.enuPeriodTicks, _
                                           1, _
                                           "")
            Case Else
                Call oPeriod.Initialize(BaseTimeframe.Periodicity, BaseTimeframe.Compression, BaseTimeframe.Periodicity, BaseTimeframe.Compression, "")
        End Select

        ' The bar count is checked after the type fields, so it is reported only once those pass.
        If Not IsNumeric(txtNumBars.Text) Then
            sMsg = "'%1' is not a valid. Please enter a numeric value for the number of bars to load."
            ReDim asMsgParms(0)
            asMsgParms(0) = txtNumBars.Text
            MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

            Return False
        End If

        nNumBars = CInt(txtNumBars.Text)

        ' ValidateNumBars runs only when CPeriod.IsTimeBased accepts the periodicity. It is given
        ' the base periodicity and compression and the current time, and nMaxNumBarsAllowed is
        ' then shown as the upper bound in the message.
        If CPeriod.IsTimeBased(oPeriod.Periodicity) AndAlso CUtility.ValidateNumBars(nNumBars, oPeriod.BasePeriodicity, oPeriod.BaseCompression, goGlobals.OT_Now, nMaxNumBarsAllowed) = False Then
            sMsg = "'%1' is not a valid value. Please enter a number between 1 and %2 for the number of bars to load."
            ReDim asMsgParms(1)
            asMsgParms(0) = txtNumBars.Text
            asMsgParms(1) = Format(nMaxNumBarsAllowed)
            MsgBox(TL(sMsg, asMsgParms), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Invalid data"))

            Return False
        End If

        'the max bars loaded is 2000
        If nNumBars > 2000 Then
            ' Applies to every type. A count of 2500 is rejected here even when ValidateNumBars
            ' accepted it.
            MsgBox("The max bars loaded is 2000", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, _
                               "Max Number of bars loaded")
            Return False
        End If

        'monthly - the max bars loaded is 250
        If optMonthly.Checked AndAlso nNumBars > 250 Then
            ' Monthly has a tighter cap: 300 passes the 2000 limit but fails here.
            MsgBox("The max bars loaded is 250 for Monthly timeframe", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, _
                               "Max Number of bars loaded")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Sets the captions of the fixed controls. UpdateUI later replaces lblNumBars' text with a
    ''' type-specific label.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Add Periods")
        optMonthly.Text = TL("Monthly")
        optWeekly.Text = TL("Weekly")
        optDaily.Text = TL("Daily")
        optMinute.Text = TL("Minute")
        lblWeeks.Text = TL("Weeks")
        lblDays.Text = TL("Days")
        lblMinutes.Text = TL("Minutes")
        lblNumBars.Text = TL("Number of bars to load")
        chkVote.Text = TL("To be voted")
        cmdCancel.Text = TL("&Cancel")
        cmdOK.Text = TL("&OK")
    End Sub

    Private ReadOnly Property BaseTimeframe() As CPeriod
        Get
            ' Returns the CPeriod stored in the selected item. With nothing selected,
            ' SelectedIndex is -1 and Items(-1) throws ArgumentOutOfRangeException, so every
            ' caller relies on the combo having an entry selected.
            BaseTimeframe = CType(CType(cmbBasedOnTimeframe.Items(cmbBasedOnTimeframe.SelectedIndex), ListItem).oData, CPeriod)
        End Get
    End Property

    ''' <summary>
    ''' Item order matters: index 0 is ATR and becomes the default. Each ListItem carries the unit
    ''' enum as oData, which the unit tests in the handlers and CodeCompression read back.
    ''' </summary>
    Private Sub InitializeParamTypeCombo(ByVal oCombo As System.Windows.Forms.ComboBox)
        oCombo.Items.Add(New ListItem(enuPriceUnit.enuPriceUnitATR, TL("ATR")))
        oCombo.Items.Add(New ListItem(enuPriceUnit.enuPriceUnitPercent, TL("Percent")))
        oCombo.Items.Add(New ListItem(enuPriceUnit.enuPriceUnitPoints, TL("Points")))

        oCombo.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' The volume combo reuses the ATR value for average volume and the Points value for shares.
    ''' The same unit tests in the handlers, CodeCompression and GetParamTypeParameters therefore
    ''' apply to volume.
    ''' </summary>
    Private Sub InitializeParamTypeVolumeCombo(ByVal oCombo As System.Windows.Forms.ComboBox)
        oCombo.Items.Add(New ListItem(enuPriceUnit.enuPriceUnitATR, TL("Avg Vol")))
        oCombo.Items.Add(New ListItem(enuPriceUnit.enuPriceUnitPoints, TL("Shares")))

        oCombo.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Packs the size box, the chosen unit, the periods box, an optional extra box and the update
    ''' flag into the parameter string with CPeriod.BuildPeriodParamsString. The optUpdateOnTicks
    ''' parameter hides the form's control of the same name; callers pass that control in.
    ''' </summary>
    Private Function GetParamTypeParameters(ByVal ctlValue As System.Windows.Forms.TextBox, _
                                            ByVal ctlUnit As System.Windows.Forms.ComboBox, _
                                            ByVal ctlPeriods As System.Windows.Forms.TextBox, _
                                            ByVal ctlUserParam1 As System.Windows.Forms.TextBox, _
                                            ByVal optUpdateOnTicks As System.Windows.Forms.RadioButton) As String
        Dim fUserParam1 As Single
        Dim bUpdateOnTicks As Boolean
        ' Only point and figure supplies an extra box (reversal boxes); the other callers pass
        ' Nothing, which becomes 0.
        If ctlUserParam1 Is Nothing Then   'For pnf
            fUserParam1 = 0
        Else
            fUserParam1 = CSng(ctlUserParam1.Text)
        End If
        If optUpdateOnTicks Is Nothing Then
            bUpdateOnTicks = False
        Else
            bUpdateOnTicks = optUpdateOnTicks.Checked
        End If
        ' Periods pass through CSng then CInt, which rounds half to even. For example, "14.6"
        ' becomes 15 and "14.5" becomes 14.
        Return CPeriod.BuildPeriodParamsString(CSng(ctlValue.Text), CType(CInt(CType(ctlUnit.Items(ctlUnit.SelectedIndex), ListItem).oData), enuPriceUnit), CInt(CSng(ctlPeriods.Text)), fUserParam1, bUpdateOnTicks)
    End Function
    ''' <summary>
    ''' Compression for the calculated bar types. It reads the unit from the combo's oData and packs
    ''' it with the value through CPeriod.CodeCompression. When bPointsAsOne is set, which only the
    ''' volume caller does, a Points (Shares) unit returns 1 instead.
    ''' </summary>
    Private Function CodeCompression(ByVal ctlUnit As System.Windows.Forms.ComboBox, _
                                     ByVal fValue As Single, _
                                     ByVal bPointsAsOne As Boolean) As Short
        Dim nUnit As enuPriceUnit
        nUnit = CType(CInt(CType(ctlUnit.Items(ctlUnit.SelectedIndex), ListItem).oData), enuPriceUnit)

        If bPointsAsOne AndAlso nUnit = enuPriceUnit.enuPriceUnitPoints Then
            Return 1
        Else
            Return CPeriod.CodeCompression(nUnit, fValue)
        End If
    End Function

    ''' <summary>
    ''' Rebuilds the list from scratch each call: an optional tick base first, then each
    ''' non-calculated period in array order, skipping any whose description matches an existing
    ''' entry. For example, Daily, 5-minute, a Renko period and Daily again give two entries; Renko
    ''' is skipped as calculated and the second Daily as a duplicate. With a null array only the
    ''' tick entry, if any, remains.
    ''' </summary>
    Private Sub InitializeBasePeriodCombo(ByVal aoAllPeriods() As CPeriod, ByVal bIncludeTicks As Boolean)

        Dim oPeriod As CPeriod
        Dim sDescription As String
        Dim i As Integer

        Dim bExists As Boolean

        cmbBasedOnTimeframe.Items.Clear()
        If bIncludeTicks Then
            ' The tick base is ticks with compression 1 on a 1-minute base, the same shape
            ' GetPeriod gives tick periods.
            oPeriod = New CPeriod(enuPeriodicity.enuPeriodTicks, 1, enuPeriodicity.enuPeriodMinutes, 1, String.Empty)
            cmbBasedOnTimeframe.Items.Add(New ListItem(oPeriod, CPeriod.GetDescription(oPeriod, CPeriod.enuCPeriodDescription.enuNiceCaseTL)))
        End If

        If Not (aoAllPeriods Is Nothing) Then
            For Each oPeriod In aoAllPeriods
                If Not CPeriod.IsCalculated(oPeriod.Periodicity) Then
                    sDescription = CPeriod.GetDescription(oPeriod, CPeriod.enuCPeriodDescription.enuNiceCaseTL)

                    bExists = False
                    ' Duplicates are found by caption text, not by periodicity and compression, so
                    ' two periods with identical descriptions collapse into one entry.
                    For i = 0 To cmbBasedOnTimeframe.Items.Count - 1
                        If CType(cmbBasedOnTimeframe.Items(i), ListItem).sCaption = sDescription Then
                            bExists = True
                        End If
                    Next

                    If Not bExists Then _
                        cmbBasedOnTimeframe.Items.Add(New ListItem(oPeriod, sDescription))
                End If
            Next oPeriod
        End If

        ' With a tick base and at least one other entry, the first real period is selected, so
        ' ticks are chosen only when they are the only option. An empty list leaves no selection,
        ' and BaseTimeframe then cannot be used. Setting SelectedIndex raises the base-combo
        ' handler.
        If bIncludeTicks AndAlso cmbBasedOnTimeframe.Items.Count > 1 Then
            cmbBasedOnTimeframe.SelectedIndex = 1
        ElseIf cmbBasedOnTimeframe.Items.Count > 0 Then
            cmbBasedOnTimeframe.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Reports whether the base list holds an entry with the given periodicity. A compression of
    ''' zero or less matches any compression; a positive one must match exactly. For example,
    ''' (Minutes, 0) matches any minute base, while (Minutes, 5) matches only a 5-minute base.
    ''' </summary>
    Private Function BasePeriodExists(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As Boolean
        Dim i As Integer
        Dim oPeriod As CPeriod

        For i = 0 To cmbBasedOnTimeframe.Items.Count - 1
            oPeriod = CType(CType(cmbBasedOnTimeframe.Items(i), ListItem).oData, CPeriod)
            If oPeriod.Periodicity = nPeriodicity Then
                If nCompression <= 0 OrElse oPeriod.Compression = nCompression Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function
End Class
