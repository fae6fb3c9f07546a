' Edits the training settings of a CMatrix through a panel of text boxes, options and checkboxes.
' Initialize copies a matrix into the controls, ValidateInput checks their ranges, and GetValues
' copies them back, so ValidateInput should pass before GetValues is called. Change handlers raise
' three flags in tiers: Dirty for any edit, NeedMining for edits that alter mining input, and
' NeedSamples for edits that alter the collected data. The caller reads these flags after editing
' to decide how much work to redo. When Initialize gets a parameter delegate, clicking some fields
' also passes a labelled parameter to it, and the period and direction controls are locked.
Option Strict Off
Option Explicit On

Imports ZenveLor

Public Class ctlMatrixSettings
    Inherits ZenveLor.ctlBase

    Private mbShowLong As Boolean
    ''' <summary>
    ''' When False, Initialize disables every settings frame, chkAutomatic_CheckedChanged returns at
    ''' once, and chkDataMining_CheckedChanged keeps the search and convergence frames disabled.
    ''' </summary>
    Private mbEditable As Boolean
    ''' <summary>
    ''' Research mode shows the warm-up field and makes DisplaySettings, GetValues and ValidateInput
    ''' include the warm-up value; outside it the warm-up is neither shown, checked nor written.
    ''' </summary>
    Private mbResearch As Boolean
    ''' <summary>
    ''' Set True at the end of Initialize, and cleared by Terminate and by any failed check in
    ''' ValidateFLSettings.
    ''' </summary>
    Private mbInitialized As Boolean 'Flag used to indicate the settings have been initialized
    ''' <summary>
    ''' Stored by Initialize; Nothing means the MouseUp handlers return at once and no controls are
    ''' locked for parameter use.
    ''' </summary>
    Private mdelAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter

    ''' <summary>
    ''' Raised by every change handler and cleared only in Initialize; exposed through Dirty.
    ''' </summary>
    Private mbDirty As Boolean
    ''' <summary>
    ''' Raised by DirtyEvent2 and optBacktest_CheckedChanged, that is by period, direction and
    ''' symbol-scope changes, and cleared only in Initialize.
    ''' </summary>
    Private mbNeedSamples As Boolean 'Data samples need to be recollected
    ''' <summary>
    ''' Raised by every handler that raises mbNeedSamples, and also by bin and max-sample edits
    ''' through DirtyEvent3.
    ''' </summary>
    Private mbNeedMining As Boolean 'Data mining needs to be performed

    ''' <summary>
    ''' Passed as the title of every validation message box.
    ''' </summary>
    Private BLOCK As String 'Block or agent name

    ''' <summary>
    ''' Only assigns captions and tooltips, each passed through TL; it changes no setting values or
    ''' flags.
    ''' </summary>
    Protected Overrides Sub TranslateForm()

        fraTrainFor.Text = TL("Generate Matrix for")
        optLongs.Text = TL("Longs")
        optShorts.Text = TL("Shorts")
        optBoth.Text = TL("Both")

        fraTrainMatrix.Text = TL("Train Matrix")
        optOneSymbol.Text = TL("Individually for each Symbol")
        optAllSymbols.Text = TL("Global for all Symbols in list")

        fraDataPeriod.Text = TL("Data Collection Period")
        optBacktest.Text = TL("Use backtest period")
        lblBars.Text = TL("bars")
        lblPriorTo.Text = TL("prior to")

        fraSearchSettings.Text = TL("Search Settings")
        fraMatrixSettings.Text = TL("Matrix Training Settings")
        chkAutomatic.Text = TL("Automatic")
        lblBins.Text = TL("Number of Bins:")
        lblSurvivors.Text = TL("Survivors:")
        lblIterations.Text = TL("Max Iterations:")
        lblPopulation.Text = TL("Population Size:")
        lblConvergence.Text = TL("Convergence Iterations:")

        '====Tooltips======================
        ToolTip1.SetToolTip(chkAutomatic, TL("Automatically configure the trianing settings."))
        ToolTip1.SetToolTip(optLongs, TL("Train a matrix for long signals only."))
        ToolTip1.SetToolTip(optShorts, TL("Train a matrix for short signals only."))
        ToolTip1.SetToolTip(optBoth, TL("Train matrices for long and short signals."))
        ToolTip1.SetToolTip(optBacktest, TL("Train using the backtest period."))
        ToolTip1.SetToolTip(optCustomDate, TL("Train using a custom defined period."))
        ToolTip1.SetToolTip(optOneSymbol, TL("Train a matrix for each individual symbol."))
        ToolTip1.SetToolTip(optAllSymbols, TL("Train one matrix for all symbols."))
        ToolTip1.SetToolTip(txtBins, TL("Number of bins for mesurement discretization."))
        ToolTip1.SetToolTip(txtSurvivors, TL("Number of survivors at each iteration."))
        ToolTip1.SetToolTip(txtPopulation, TL("Population size for solution search."))
        ToolTip1.SetToolTip(txtMutation, TL("Percentage of individuals that mutate at each iteration."))
        ToolTip1.SetToolTip(txtMaxSamples, TL("Number of samples to use for training."))
        ToolTip1.SetToolTip(txtIterations, TL("Maximum number of iterations."))
        ToolTip1.SetToolTip(txtConvergence, TL("Stop training if certainty hasn't changed in so many iterations."))

    End Sub


    ''' <summary>
    ''' Initialize the user control
    ''' </summary>
    ''' <param name="oMatrix">The matrix being used for training</param>
    ''' <param name="bResearch">Research mode</param>
    Public Sub Initialize(ByVal oMatrix As CMatrix, ByVal bEditable As Boolean, ByVal bResearch As Boolean, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter)
        ' e is handed to modOTError.FilterNativeException in the Catch filter and its text is
        ' appended to the logged stack trace. The Catch runs only when that filter returns True;
        ' otherwise the exception propagates to the caller. The same pattern repeats in every
        ' method below.
        Dim e As String = String.Empty
        Try
            mdelAddParam = delAddParam
            ' Both modes are stored before DisplaySettings, because the values assigned there fire
            ' change handlers that read mbEditable.
            mbEditable = bEditable
            mbResearch = bResearch
            lblWarmup.Visible = bResearch
            txtWarmup.Visible = bResearch
            ' Frames follow the editable mode here; chkDataMining_CheckedChanged may disable the
            ' search and convergence frames again when DisplaySettings changes the data-mining
            ' checkbox.
            fraTrainFor.Enabled = mbEditable
            fraTrainMatrix.Enabled = mbEditable
            fraDataPeriod.Enabled = mbEditable
            fraMatrixSettings.Enabled = mbEditable
            fraSearchSettings.Enabled = mbEditable
            fraConvergenceSettings.Enabled = mbEditable
            '====Display the settings==========
            DisplaySettings(oMatrix)
            ' In automatic mode the loaded population, survivors and mutation are overwritten with
            ' the fixed automatic values and their boxes disabled. With automatic off,
            ' EnableControls is not called here, so those boxes keep whatever enabled state they
            ' already had.
            If chkAutomatic.Checked = True Then
                SetAutomaticSettings()
                EnableControls()
            End If
            ' With a delegate, the symbol options and several numeric boxes get a hand cursor, and
            ' the direction frame, both period options, the automatic checkbox and the last date
            ' box are disabled even in an editable panel.
            If delAddParam IsNot Nothing Then
                optAllSymbols.Cursor = Cursors.Hand
                optOneSymbol.Cursor = Cursors.Hand
                txtBarsPriorTo.Cursor = Cursors.Hand
                txtBins.Cursor = Cursors.Hand
                txtPopulation.Cursor = Cursors.Hand
                txtSurvivors.Cursor = Cursors.Hand
                txtIterations.Cursor = Cursors.Hand
                txtConvergence.Cursor = Cursors.Hand
                fraTrainFor.Enabled = False
                optBacktest.Enabled = False
                optCustomDate.Enabled = False
                chkAutomatic.Enabled = False
                txtLastDate.Enabled = False
            End If
            ' Reset last, because DisplaySettings and SetAutomaticSettings assign control values
            ' and fire the handlers that raise these flags; without this a freshly loaded panel
            ' would already report Dirty, NeedSamples and NeedMining.
            mbDirty = False
            mbNeedSamples = False
            mbNeedMining = False
            mbInitialized = True
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            Dim sMsg As String = ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & e
            modOTError.LogError(ex, Err.Number, Err.Description, sMsg, False)
        End Try

    End Sub

    ''' <summary>
    ''' Only clears mbInitialized; it leaves the controls, the delegate and the change flags as they
    ''' are.
    ''' </summary>
    Public Sub Terminate()
        Dim e As String = String.Empty
        Try
            mbInitialized = False

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            Dim sMsg As String = ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & e
            modOTError.LogError(ex, Err.Number, Err.Description, sMsg, False)
        End Try

    End Sub

    ''' <summary>
    ''' Copies every matrix setting into its control, passing each value through TL before assigning
    ''' it. The assignments fire the TextChanged and CheckedChanged handlers, which is why
    ''' Initialize resets the flags afterwards. If TrainFor matches none of the three cases, the
    ''' direction options keep their previous state.
    ''' </summary>
    Private Sub DisplaySettings(ByVal oMatrix As CMatrix)
        '====Data Structures========================
        If oMatrix.Automatic Then
            chkAutomatic.Checked = True
        Else
            chkAutomatic.Checked = False
        End If
        txtBins.Text = TL(oMatrix.NumBins)
        txtPopulation.Text = TL(oMatrix.Population)
        txtMaxSamples.Text = TL(oMatrix.MaxSamples)
        txtSurvivors.Text = TL(oMatrix.Survivors)
        txtMutation.Text = TL(oMatrix.MutationRate)
        txtIterations.Text = TL(oMatrix.Epochs)
        txtConvergence.Text = TL(oMatrix.ConvergenceStop)
        chkDataMining.Checked = oMatrix.DataMining
        Select Case oMatrix.TrainFor
            Case CMatrix.enuTrainFor.enuBoth : optBoth.Checked = True
            Case CMatrix.enuTrainFor.enuLong : optLongs.Checked = True
            Case CMatrix.enuTrainFor.enuShort : optShorts.Checked = True
        End Select

        ' Each pair is set from one Boolean and its negation, so the two options of a pair end up
        ' opposite, e.g. BackTest False checks the custom date option.
        optBacktest.Checked = oMatrix.BackTest
        optCustomDate.Checked = Not oMatrix.BackTest
        optAllSymbols.Checked = oMatrix.Global
        optOneSymbol.Checked = Not oMatrix.Global
        txtBarsPriorTo.Text = TL(oMatrix.BarsPriorTo)
        txtLastDate.Text = TL(oMatrix.LastDate)
        If mbResearch Then
            txtWarmup.Text = TL(oMatrix.WarmUp)
        End If

    End Sub

    ''' <summary>
    ''' Survivors, population and mutation are editable only while automatic is off; bins,
    ''' iterations and convergence are not touched here.
    ''' </summary>
    Private Sub EnableControls()
        txtSurvivors.Enabled = Not (chkAutomatic.Checked)
        txtPopulation.Enabled = Not (chkAutomatic.Checked)
        txtMutation.Enabled = Not (chkAutomatic.Checked)
    End Sub


    ''' <summary>
    ''' Get the GUI values into the CMatrix object
    ''' </summary>
    ''' <param name="oMatrix">The matrix being used for training</param>
    Public Sub GetValues(ByRef oMatrix As CMatrix)
        Dim e As String = String.Empty
        Try
            ' Option Strict Off lets each text value convert implicitly to the property's type on
            ' assignment, e.g. "50" becomes 50. Text that cannot convert makes the assignment
            ' throw, leaving the earlier properties already written and the later ones unchanged.
            oMatrix.Automatic = chkAutomatic.Checked
            oMatrix.NumBins = txtBins.Text
            oMatrix.Population = txtPopulation.Text
            oMatrix.Survivors = txtSurvivors.Text
            oMatrix.MutationRate = txtMutation.Text
            oMatrix.MaxSamples = txtMaxSamples.Text
            ' Select Case True runs the first case whose option is checked; if none of the three
            ' is checked, TrainFor keeps its previous value.
            Select Case True
                Case optBoth.Checked : oMatrix.TrainFor = CMatrix.enuTrainFor.enuBoth
                Case optLongs.Checked : oMatrix.TrainFor = CMatrix.enuTrainFor.enuLong
                Case optShorts.Checked : oMatrix.TrainFor = CMatrix.enuTrainFor.enuShort
            End Select

            oMatrix.Global = optAllSymbols.Checked
            oMatrix.BackTest = optBacktest.Checked
            ' Read with explicit CInt and CDate even when the backtest option is selected and
            ' these boxes are disabled, so their text must still convert.
            oMatrix.BarsPriorTo = CInt(txtBarsPriorTo.Text)
            oMatrix.LastDate = CDate(txtLastDate.Text)
            oMatrix.Epochs = txtIterations.Text
            oMatrix.ConvergenceStop = txtConvergence.Text
            oMatrix.DataMining = chkDataMining.Checked
            '====Get the warm-up period=======
            If mbResearch Then
                oMatrix.WarmUp = txtWarmup.Text
            End If
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            Dim sMsg As String = ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & e
            modOTError.LogError(ex, Err.Number, Err.Description, sMsg, False)
        End Try


    End Sub

    ''' <summary>
    ''' Set the automatic configuration recommended for non-expert users.
    ''' </summary>
    Public Sub SetAutomaticSettings()
        Dim e As String = String.Empty
        Try
            ' Does nothing unless chkAutomatic is checked. The integers convert to the text "100",
            ' "5" and "10", and each assignment that changes a box's text fires DirtyEvent,
            ' raising mbDirty.
            If chkAutomatic.Checked = True Then
                txtPopulation.Text = 100
                txtSurvivors.Text = 5
                txtMutation.Text = 10
            End If
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            Dim sMsg As String = ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & e
            modOTError.LogError(ex, Err.Number, Err.Description, sMsg, False)
        End Try

    End Sub

    ''' <summary>
    ''' Validate UI input. Check the range of the data
    ''' </summary>
    ''' <param name="bThrowWarnings">Whether to throw warnings or not</param>
    ''' <returns>Whether the data matches the specifications or not</returns>
    Public Function ValidateInput(ByVal bThrowWarnings As Boolean) As Boolean
        ' Checks fields in a fixed order and stops at the first failure, showing one message only
        ' when bThrowWarnings is True. Each early Exit Function returns False, the default of the
        ' Boolean result, as does a caught exception; only reaching the end returns True.
        Dim e As String = String.Empty
        Try
            If mbResearch Then
                ' OrElse short-circuits, so CSng only runs on text that IsNumeric accepted; a
                ' warm-up of 0 or a fraction such as 2.5 passes.
                If Not IsNumeric(txtWarmup.Text) OrElse CSng(txtWarmup.Text) < 0 Then
                    If bThrowWarnings Then
                        MsgBox(TL("The 'Warm up period' value needs to be a positive numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
                    End If
                    Exit Function
                End If
            End If
            ' CInt rounds before the comparison, so "0.6" becomes 1 and passes, while "0.4"
            ' becomes 0 and fails. Text beyond the Integer range passes IsNumeric but makes CInt
            ' throw, so it leaves through the Catch instead of showing this message. The box is
            ' checked even in backtest mode.
            If Not IsNumeric(txtBarsPriorTo.Text) OrElse CInt(txtBarsPriorTo.Text) < 1 Then
                If bThrowWarnings Then
                    MsgBox(TL("The 'Data Collection Number of Bars' value needs to be a positive numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
                End If
                Exit Function
            End If

            ' Checked even when the backtest option is selected, so an empty or unparsable custom
            ' date fails validation in either period mode.
            If Not IsDate(txtLastDate.Text) Then
                If bThrowWarnings Then
                    MsgBox(TL("The 'Data Collection Last Date' value needs to be in date format!"), MsgBoxStyle.Exclamation, BLOCK)
                End If
                Exit Function
            End If

            ' ValidateFLSettings shows its own message, so a failure here only stops the checks.
            If ValidateFLSettings(bThrowWarnings) = False Then
                Exit Function
            End If

            ' Both counts must be at least 1 after CInt rounding, e.g. "0.5" rounds to 0 and
            ' fails, while "1.5" rounds to 2 and passes.
            If Not IsNumeric(txtIterations.Text) OrElse CInt(txtIterations.Text) <= 0 Then
                If bThrowWarnings Then
                    MsgBox(TL("The 'Max Iterations' value needs to be a positive numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
                End If
                Exit Function
            End If
            If Not IsNumeric(txtConvergence.Text) OrElse CInt(txtConvergence.Text) <= 0 Then
                If bThrowWarnings Then
                    MsgBox(TL("The 'Convergence Iterations' value needs to be a positive numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
                End If
                Exit Function

            End If
            Return True

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            Dim sMsg As String = ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & e
            modOTError.LogError(ex, Err.Number, Err.Description, sMsg, False)
        End Try
    End Function

    ''' <summary>
    ''' Checks bins, population, survivors, mutation and max samples in that order and returns True
    ''' only when all five pass. Limits after conversion: bins at least 2, population and max
    ''' samples at least 1, survivors and mutation at least 0. The first failure shows its message
    ''' when asked, clears mbInitialized and returns False by default. CInt rounds first, so bins of
    ''' "1.6" becomes 2 and passes.
    ''' </summary>
    Private Function ValidateFLSettings(ByVal bThrowWarnings As Boolean) As Boolean
        If Not IsNumeric(txtBins.Text) OrElse CInt(txtBins.Text) < 2 Then
            If bThrowWarnings Then
                MsgBox(TL("The 'Bins' value needs to be a numeric value greater than 1!"), MsgBoxStyle.Exclamation, BLOCK)
            End If
            mbInitialized = False
            Exit Function
        ElseIf Not IsNumeric(txtPopulation.Text) OrElse CInt(txtPopulation.Text) < 1 Then
            If bThrowWarnings Then
                MsgBox(TL("The 'Popoulation Size' value needs to be a positive numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
            End If
            mbInitialized = False
            Exit Function
        ElseIf Not IsNumeric(txtSurvivors.Text) OrElse CInt(txtSurvivors.Text) < 0 Then
            If bThrowWarnings Then
                MsgBox(TL("The 'Survivors' value needs to be a non-negative numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
            End If
            mbInitialized = False
            Exit Function
        ElseIf Not IsNumeric(txtMutation.Text) OrElse CSng(txtMutation.Text) < 0 Then
            If bThrowWarnings Then
                MsgBox(TL("The 'Mutation Rate' value needs to be a non-negative numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
            End If
            mbInitialized = False
            Exit Function
        ElseIf Not IsNumeric(txtMaxSamples.Text) OrElse CInt(txtMaxSamples.Text) < 1 Then
            If bThrowWarnings Then
                MsgBox(TL("The 'Max Samples' value needs to be a positive numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
            End If
            mbInitialized = False
            Exit Function
        Else
            Return True
        End If

    End Function
    ''' <summary>
    ''' Search and convergence edits and warm-up edits only mark the panel dirty; they request
    ''' neither new samples nor new mining.
    ''' </summary>
    Private Sub DirtyEvent(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSurvivors.TextChanged, txtPopulation.TextChanged, txtMutation.TextChanged, txtIterations.TextChanged, txtConvergence.TextChanged, txtWarmup.TextChanged
        Dim sMsg As String = String.Empty
        Try
            mbDirty = True

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            Dim sMSG2 As String = ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & sMsg
            modOTError.LogError(ex, Err.Number, Err.Description, sMSG2, True)
        End Try

    End Sub

    ''' <summary>
    ''' Handler if settings that will need a refetch of data samples for training
    ''' </summary>
    Private Sub DirtyEvent2(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtBarsPriorTo.TextChanged, txtLastDate.TextChanged, optBoth.CheckedChanged, optShorts.CheckedChanged, optLongs.CheckedChanged, optAllSymbols.CheckedChanged, optOneSymbol.CheckedChanged
        Dim sMsg As String = String.Empty
        Try
            ' Period, direction and symbol-scope changes affect both the collected samples and the
            ' mining built on them, so all three flags are raised together.
            mbNeedSamples = True
            mbNeedMining = True
            mbDirty = True

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            Dim sMSG2 As String = ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & sMsg
            modOTError.LogError(ex, Err.Number, Err.Description, sMSG2, True)
        End Try

    End Sub
    ''' <summary>
    ''' Bin and max-sample edits change the mining input but not the collected samples, so
    ''' NeedSamples is left as it was.
    ''' </summary>
    Private Sub DirtyEvent3(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtBins.TextChanged, txtMaxSamples.TextChanged
        Dim sMsg As String = String.Empty
        Try
            mbNeedMining = True
            mbDirty = True

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            Dim sMSG2 As String = ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & sMsg
            modOTError.LogError(ex, Err.Number, Err.Description, sMSG2, True)
        End Try

    End Sub

    Private Sub chkAutomatic_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAutomatic.CheckedChanged
        Dim sMsg As String = String.Empty
        Try
            ' In a read-only panel, a checkbox change made by DisplaySettings neither applies
            ' automatic values nor changes box enablement. In an editable panel this handler
            ' applies them during DisplaySettings already, before Initialize checks chkAutomatic
            ' itself.
            If mbEditable = False Then Exit Sub
            If chkAutomatic.Checked = True Then
                SetAutomaticSettings()
            End If
            EnableControls()
            mbDirty = True

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            Dim sMSG2 As String = ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & sMsg
            modOTError.LogError(ex, Err.Number, Err.Description, sMSG2, True)
        End Try
    End Sub

    Private Sub chkDataMining_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDataMining.CheckedChanged
        Dim sMsg As String = String.Empty
        Try
            ' Data mining on disables the search and convergence frames; with it off they follow
            ' mbEditable. Unlike chkAutomatic_CheckedChanged, this runs in read-only mode too and
            ' still raises mbDirty.
            fraSearchSettings.Enabled = mbEditable AndAlso Not (chkDataMining.Checked)
            fraConvergenceSettings.Enabled = mbEditable AndAlso Not (chkDataMining.Checked)
            mbDirty = True

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            Dim sMSG2 As String = ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & sMsg
            modOTError.LogError(ex, Err.Number, Err.Description, sMSG2, True)
        End Try
    End Sub


    Private Sub optBacktest_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optBacktest.CheckedChanged
        Dim sMsg As String = String.Empty
        Try
            ' Fires on both checking and unchecking, so the custom-period boxes track
            ' optCustomDate either way; switching the period source raises all three flags, like
            ' DirtyEvent2.
            txtBarsPriorTo.Enabled = optCustomDate.Checked
            txtLastDate.Enabled = optCustomDate.Checked
            mbNeedSamples = True
            mbNeedMining = True
            mbDirty = True

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            Dim sMSG2 As String = ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & sMsg
            modOTError.LogError(ex, Err.Number, Err.Description, sMSG2, True)
        End Try

    End Sub


    Private Sub optAllSymbols_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optAllSymbols.CheckedChanged
        Dim sMsg As String = String.Empty
        Try
            If mdelAddParam Is Nothing Then Exit Sub
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            Dim sMSG2 As String = ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & sMsg
            modOTError.LogError(ex, Err.Number, Err.Description, sMSG2, True)
        End Try
    End Sub

    ''' <summary>
    ''' A click on either symbol option passes the label "Symbol Matrix" to the delegate as a string
    ''' field with the arguments True, -1, 0 and 1; nothing happens without a delegate.
    ''' </summary>
    Private Sub optSymbol_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles optAllSymbols.MouseUp, optOneSymbol.MouseUp
        Dim sMsg As String = String.Empty
        Try
            If mdelAddParam Is Nothing Then Exit Sub
            mdelAddParam(New String() {Nothing, Nothing, "Symbol Matrix"}, enuFieldType.enuFieldTypeString, True, -1, 0, 1)
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            Dim sMSG2 As String = ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & sMsg
            modOTError.LogError(ex, Err.Number, Err.Description, sMSG2, True)
        End Try
    End Sub
    ''' <summary>
    ''' A click on the bars box passes the label "Number of Bars" as a long field with the trailing
    ''' arguments False, 0, 0 and 0.
    ''' </summary>
    Private Sub txtBarsPriorTo_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtBarsPriorTo.MouseUp
        Dim sMsg As String = String.Empty
        Try
            If mdelAddParam Is Nothing Then Exit Sub
            mdelAddParam(New String() {Nothing, Nothing, "Number of Bars"}, enuFieldType.enuFieldTypeLong, False, 0, 0, 0)
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            Dim sMSG2 As String = ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & sMsg
            modOTError.LogError(ex, Err.Number, Err.Description, sMSG2, True)
        End Try
    End Sub

    ''' <summary>
    ''' A click on the iterations box passes the label "Iterations" with the same long-field
    ''' arguments as the bars box.
    ''' </summary>
    Private Sub txtIterations_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtIterations.MouseUp
        Dim sMsg As String = String.Empty
        Try
            If mdelAddParam Is Nothing Then Exit Sub
            mdelAddParam(New String() {Nothing, Nothing, "Iterations"}, enuFieldType.enuFieldTypeLong, False, 0, 0, 0)
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            Dim sMSG2 As String = ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & sMsg
            modOTError.LogError(ex, Err.Number, Err.Description, sMSG2, True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a click in txtBins and passes the label "Order" with the same long-field arguments
    ''' as the bars box.
    ''' </summary>
    Private Sub txtOrder_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtBins.MouseUp
        Dim sMsg As String = String.Empty
        Try
            If mdelAddParam Is Nothing Then Exit Sub
            Dim s As String = "Order"
            mdelAddParam(New String() {Nothing, Nothing, s}, enuFieldType.enuFieldTypeLong, False, 0, 0, 0)
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            Dim sMSG2 As String = ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & sMsg
            modOTError.LogError(ex, Err.Number, Err.Description, sMSG2, True)
        End Try
    End Sub

    Private Sub txtMaxSamples_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtPopulation.MouseUp
        Dim sMsg As String = String.Empty
        Try
            If mdelAddParam Is Nothing Then Exit Sub
            Dim s As String = "Max Samples"
            mdelAddParam(New String() {Nothing, Nothing, s}, enuFieldType.enuFieldTypeLong, False, 0, 0, 0)
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            Dim sMSG2 As String = ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & sMsg
            modOTError.LogError(ex, Err.Number, Err.Description, sMSG2, True)
        End Try
    End Sub


    ''' <summary>
    ''' True once any handled change has happened since the last Initialize.
    ''' </summary>
    Public ReadOnly Property Dirty() As Boolean
        Get
            Dim e As String = String.Empty
            Try
                Return mbDirty
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
                Dim sMsg As String = ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & e
                modOTError.LogError(ex, Err.Number, Err.Description, sMsg, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Whether the data samples needs to be recollected
    ''' </summary>
    Public ReadOnly Property NeedSamples() As Boolean
        Get
            Dim e As String = String.Empty
            Try
                Return mbNeedSamples
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
                Dim sMsg As String = ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & e
                modOTError.LogError(ex, Err.Number, Err.Description, sMsg, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' True after bin, max-sample, period, direction or symbol-scope changes since the last
    ''' Initialize.
    ''' </summary>
    Public ReadOnly Property NeedMining() As Boolean
        Get
            Dim e As String = String.Empty
            Try
                Return mbNeedMining
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
                Dim sMsg As String = ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & e
                modOTError.LogError(ex, Err.Number, Err.Description, sMsg, False)
            End Try
        End Get
    End Property


End Class
