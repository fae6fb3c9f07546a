' Loads the long and short networks into the panel's controls, reads the controls back into them,
' and switches which editing is allowed. Initialize keeps the two networks and the mode flags,
' fills the lists once, then calls DisplaySettings, which ends in EnableControls. GetValues writes
' the shown side's network settings through SaveSettings and the shared ones through
' SaveGeneralSettings, then returns the kept networks. The shared values are always read from the
' long network, and the two list mappings between enum values and positions are mirror images that
' must be changed together.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError

''' <summary>
''' Loading, showing and reading back the two networks, which the panel's other parts and its
''' hosts (084 frmBlockScoring, frmNNRun) call. The network settings (hidden neurons, transfer
''' function, learning) belong to the side shown in lstShowSettings; the others are shared and
''' go to both networks.
''' </summary>
Partial Public Class ctlNNSettings

    Public Sub Initialize(ByVal oLongNN As CNeuralNetwork, ByVal oShortNN As CNeuralNetwork, ByVal bShowLong As Boolean, _
                          ByVal bEditable As Boolean, ByVal bResearch As Boolean, _
                          ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter)
        ' Filled by FilterNativeException with native exception details for the log entry in the
        ' Catch block.
        Dim sError As String = String.Empty

        Try
            ' Cleared first and set again only on the last line, so a load that throws and is
            ' logged leaves the panel marked as not initialized.
            mbInitialized = False
            moLongNN = oLongNN
            moShortNN = oShortNN
            mbShowLong = bShowLong
            mbEditable = bEditable
            mbResearch = bResearch
            mdelAddParam = delAddParam

            ' List positions are the enum values, but for the dynamic step, where the half year
            ' (5) comes before the year (4), as lstDynamicStep_SelectedIndexChanged maps them.
            If cmbRescaleMethod.Items.Count = 0 Then cmbRescaleMethod.Items.AddRange(New Object() {TL("None"), TL("Min-Max"), TL("Z-Score")})
            ' Both lists are filled only while empty, so a second Initialize on the same panel
            ' does not add the items twice.
            If lstDynamicStep.Items.Count = 0 Then lstDynamicStep.Items.AddRange(New Object() {TL("Daily"), TL("Weekly"), TL("Monthly"), TL("Quarterly"), TL("Half-yearly"), TL("Yearly")})
            lblWarmup.Visible = bResearch
            txtWarmup.Visible = bResearch

            ' Position 0 is the long side and 1 the short side, matching the choice
            ' DisplaySettings makes from mbShowLong.
            lstShowSettings.SelectedIndex = IIf(bShowLong, 0, 1)
            DisplaySettings()

            fraTrainFor.Enabled = bEditable
            fraTrainNets.Enabled = bEditable
            fraDataPeriod.Enabled = bEditable
            fraData.Enabled = bEditable
            ' When data mining is checked, the network and convergence frames stay locked even on
            ' an editable panel.
            fraNNSettings.Enabled = bEditable And Not chkDataMining.Checked
            fraConvergenceSettings.Enabled = bEditable And Not chkDataMining.Checked

            ' Loading the controls raised the change handlers; a fresh panel has no changes.
            mbDirty = False
            mbInitialized = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            ' The error is logged and not rethrown, so the caller gets no sign that loading
            ' stopped part way.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sError, False)
        End Try
    End Sub

    Public Sub Terminate()
        ' Only the flag is cleared; the networks and the controls keep their values.
        mbInitialized = False
    End Sub

    ''' <summary>
    ''' Sets the input counts that the data collection found for each side.
    ''' </summary>
    Public Sub ChangeInput(ByVal nInputsLong As Integer, ByVal nInputsShort As Integer)
        moLongNN.Inputs = nInputsLong
        moShortNN.Inputs = nInputsShort
        ' Both networks take their counts, but the text box shows only the side currently
        ' selected.
        txtInputs.Text = CStr(IIf(mbShowLong, nInputsLong, nInputsShort))
    End Sub

    ''' <summary>
    ''' Stores the controls in the networks and hands them back. ValidateInput must pass first.
    ''' </summary>
    Public Sub GetValues(ByRef oLongNN As CNeuralNetwork, ByRef oShortNN As CNeuralNetwork, ByRef bShowLong As Boolean)
        Dim sError As String = String.Empty

        Try
            ' The current input counts are passed straight back in, so saving keeps the counts
            ' that ChangeInput or Initialize set.
            SaveSettings(moLongNN.Inputs, moShortNN.Inputs)
            SaveGeneralSettings()
            ' Assigned only after both saves succeed; if a conversion throws, the error is logged
            ' and the ByRef arguments keep the caller's values.
            oLongNN = moLongNN
            oShortNN = moShortNN
            bShowLong = mbShowLong

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the shared settings, taken from the long network, and the network settings of the
    ''' side shown.
    ''' </summary>
    Private Sub DisplaySettings()
        ' The hidden neurons, transfer function and learning settings below come from this chosen
        ' side, while every other control reads the long network.
        Dim oNN As CNeuralNetwork = IIf(mbShowLong, moLongNN, moShortNN)

        Select Case moLongNN.TrainFor
            Case CNeuralNetwork.enuTrainFor.enuBoth : optBoth.Checked = True
            Case CNeuralNetwork.enuTrainFor.enuLong : optLongs.Checked = True
            Case CNeuralNetwork.enuTrainFor.enuShort : optShorts.Checked = True
        End Select

        chkAutomatic.Checked = oNN.Automatic
        txtInputs.Text = CStr(oNN.Inputs)
        txtHiddenNeurons.Text = CStr(oNN.HiddenNeurons)
        ' Position 0 stands for an extra layer, 1 for none; EnableControls uses the same position
        ' to unlock the second layer's neuron count.
        lstExtraLayer.SelectedIndex = IIf(oNN.ExtraLayer, 0, 1)
        txtHiddenNeuronsEL.Text = CStr(oNN.HiddenNeuronsTwo)
        lstTransferFunction.SelectedIndex = oNN.TransferFunction
        txtMaxSamples.Text = CStr(oNN.MaxSamples)
        optAdaptive.Checked = oNN.Adaptive
        optConstant.Checked = Not oNN.Adaptive
        txtLearningRate.Text = CStr(oNN.LearningRate)
        txtMomentum.Text = CStr(oNN.Momentum)
        txtMaxError.Text = CStr(oNN.MaxError)

        optAllSymbols.Checked = moLongNN.Global
        optOneSymbol.Checked = Not moLongNN.Global
        optDynamic.Checked = moLongNN.Dynamic
        optStatic.Checked = Not moLongNN.Dynamic
        ' Swaps the last two values: a DynamicStep of 5 selects position 4 ("Half-yearly"), 4
        ' selects position 5 ("Yearly"), and 2 selects position 2 ("Monthly").
        Select Case CInt(moLongNN.DynamicStep)
            Case 5 : lstDynamicStep.SelectedIndex = 4
            Case 4 : lstDynamicStep.SelectedIndex = 5
            Case Else : lstDynamicStep.SelectedIndex = CInt(moLongNN.DynamicStep)
        End Select
        optCluster.Checked = moLongNN.Cluster
        optIndividual.Checked = Not moLongNN.Cluster
        txtNumIndividuals.Text = CStr(moLongNN.NumIndividuals)
        optBacktest.Checked = moLongNN.BackTest
        optCustomDate.Checked = Not moLongNN.BackTest
        txtBarsPriorTo.Text = CStr(moLongNN.BarsPriorTo)
        txtLastDate.Text = CStr(moLongNN.LastDate)
        txtWarmup.Text = CStr(moLongNN.WarmUp)

        chkDataMining.Checked = moLongNN.DataMining
        chkDicretize.Checked = moLongNN.Discretize
        txtBins.Text = CStr(moLongNN.NumBins)
        cmbRescaleMethod.SelectedIndex = moLongNN.RescaleMethod
        txtSamplesOutOfRange.Text = CStr(moLongNN.SamplesOutOfRange)
        txtOutlierStDev.Text = CStr(moLongNN.OutlierStDev)

        txtIterations.Text = CStr(moLongNN.Epochs)
        ' A Precision outside the three enum values checks no option here.
        Select Case moLongNN.Precision
            Case enuNNPrecision.ePrecisionLow : optLow.Checked = True
            Case enuNNPrecision.ePrecisionMedium : optMedium.Checked = True
            Case enuNNPrecision.ePrecisionHigh : optHigh.Checked = True
        End Select
        optCrossValidation.Checked = moLongNN.Validation
        optClassic.Checked = Not moLongNN.Validation
        txtValidation.Text = CStr(moLongNN.ValidationSamples)
        chkGeneralization.Checked = moLongNN.Generalization
        txtGeneralization.Text = CStr(moLongNN.GeneralizationSamples)

        ' Runs last because the locked state depends on chkAutomatic and lstExtraLayer, both set
        ' above.
        EnableControls()
    End Sub

    ''' <summary>
    ''' Stores the shared settings in both networks.
    ''' </summary>
    Private Sub SaveGeneralSettings()
        Dim oNN As CNeuralNetwork

        ' Every shared setting gets the same control values in both networks, so the two sides
        ' cannot differ in them.
        For Each oNN In New CNeuralNetwork() {moLongNN, moShortNN}
            oNN.Global = optAllSymbols.Checked
            oNN.Dynamic = optDynamic.Checked
            ' The inverse of the mapping in DisplaySettings: position 4 stores 5 and position 5
            ' stores 4. With no selection the index is -1, no case matches, and DynamicStep keeps
            ' its old value.
            Select Case lstDynamicStep.SelectedIndex
                Case 4 : oNN.DynamicStep = 5
                Case 5 : oNN.DynamicStep = 4
                Case Is >= 0 : oNN.DynamicStep = lstDynamicStep.SelectedIndex
            End Select
            oNN.Cluster = optCluster.Checked
            ' CInt, CDate and CSng throw on text they cannot convert; CInt also rounds halves to
            ' even, so "2.5" stores 2.
            oNN.NumIndividuals = CInt(txtNumIndividuals.Text)
            oNN.BackTest = optBacktest.Checked
            oNN.BarsPriorTo = CInt(txtBarsPriorTo.Text)
            oNN.LastDate = CDate(txtLastDate.Text)
            oNN.WarmUp = CInt(txtWarmup.Text)

            oNN.DataMining = chkDataMining.Checked
            oNN.Discretize = chkDicretize.Checked
            ' CShort throws for bin counts above 32767.
            oNN.NumBins = CShort(txtBins.Text)
            ' Like the dynamic step, an empty selection leaves the stored method unchanged.
            If cmbRescaleMethod.SelectedIndex >= 0 Then oNN.RescaleMethod = cmbRescaleMethod.SelectedIndex
            oNN.SamplesOutOfRange = CInt(txtSamplesOutOfRange.Text)
            oNN.OutlierStDev = CSng(txtOutlierStDev.Text)

            oNN.Epochs = CInt(txtIterations.Text)
            ' If none of the three options is checked, Precision keeps its previous value.
            If optLow.Checked Then oNN.Precision = enuNNPrecision.ePrecisionLow
            If optMedium.Checked Then oNN.Precision = enuNNPrecision.ePrecisionMedium
            If optHigh.Checked Then oNN.Precision = enuNNPrecision.ePrecisionHigh
            oNN.Validation = optCrossValidation.Checked
            oNN.ValidationSamples = CSng(txtValidation.Text)
            oNN.Generalization = chkGeneralization.Checked
            oNN.GeneralizationSamples = CSng(txtGeneralization.Text)
        Next
    End Sub

    ''' <summary>
    ''' In automatic mode the network settings that SetAutomaticSettings fills are locked.
    ''' </summary>
    Private Sub EnableControls()
        ' Only the per-side network settings are locked; the shared settings stay as the frames in
        ' Initialize left them.
        Dim bManual As Boolean = Not chkAutomatic.Checked

        txtHiddenNeurons.Enabled = bManual
        lstExtraLayer.Enabled = bManual
        ' The second layer's count is editable only in manual mode with position 0 (an extra
        ' layer) selected.
        txtHiddenNeuronsEL.Enabled = bManual And lstExtraLayer.SelectedIndex = 0
        lstTransferFunction.Enabled = bManual
        txtMaxSamples.Enabled = bManual
        optAdaptive.Enabled = bManual
        optConstant.Enabled = bManual
        txtLearningRate.Enabled = bManual
        txtMomentum.Enabled = bManual
        txtMaxError.Enabled = bManual
    End Sub

End Class
