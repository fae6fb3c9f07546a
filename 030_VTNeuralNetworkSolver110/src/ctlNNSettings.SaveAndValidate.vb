' Moves neural network settings between this control's input fields and two CNeuralNetwork
' objects, moLongNN and moShortNN, with mbShowLong choosing which network SaveSettings writes the
' fields into. SaveSettings copies the fields into the selected network, and SetAutomaticSettings
' fills a network with derived values when its Automatic flag is set. ValidateInput checks the
' text fields in a fixed order and stops at the first failure. DirtyEvent calls it silently on
' edits and, once mbInitialized is set, saves general settings when the check passes. The
' remaining handlers keep both networks' TrainFor in step and enable dependent controls, and when
' mdelAddParam is set, several of them force their controls back to values stored in moLongNN.
Option Strict Off
Option Explicit On

Imports ZenveLor.modEnums
Imports ZenveLor.modGeneral
Imports ZenveLor.modProject
Imports ZenveLor.modOTFoundation
Imports ZenveLor.modOTError
Imports ZenveLor.modLocalize
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Partial Public Class ctlNNSettings
    Inherits ZenveLor.ctlBase

#Region "SaveSettings"

    ''' <summary>
    ''' Reads the fields through implicit conversions, allowed by Option Strict Off. Non-numeric
    ''' text fails at conversion, so the fields are expected to have passed ValidateNNSettings
    ''' first. Only the network picked by mbShowLong is changed, and Inputs comes from the argument
    ''' that matches it.
    ''' </summary>
    Public Sub SaveSettings(ByVal nInputsLong As Integer, ByVal nInputsShort As Integer)
        'purpose: Save Neural network settings into class, lonNNs and shortNNs
        'accepts: number of long and short inputs
        'returns: N/A
        Dim sError As String = String.Empty

        Try

            'capture
            Dim oNN As CNeuralNetwork
            ' IIf evaluates both arguments and returns Object, so both fields are read and the
            ' result is bound late to oNN.
            oNN = IIf(mbShowLong, moLongNN, moShortNN)
            If mbShowLong Then oNN.Inputs = nInputsLong Else oNN.Inputs = nInputsShort
            oNN.Automatic = chkAutomatic.Checked
            oNN.HiddenNeurons = txtHiddenNeurons.Text
            ' True only when the first list item is selected; no selection (-1) or any later item
            ' gives False.
            oNN.ExtraLayer = lstExtraLayer.SelectedIndex = 0
            ' Stores the list index itself, so the list order must match the enuTransferFunction
            ' values; lstTransferFunction_SelectedIndexChanged maps them back the same way.
            oNN.TransferFunction = lstTransferFunction.SelectedIndex
            oNN.HiddenNeuronsTwo = txtHiddenNeuronsEL.Text
            oNN.MaxSamples = txtMaxSamples.Text
            ' Only optAdaptive is read; any other option in its group is not stored.
            oNN.Adaptive = optAdaptive.Checked
            oNN.LearningRate = txtLearningRate.Text
            oNN.Momentum = txtMomentum.Text
            oNN.MaxError = txtMaxError.Text

            'added because stupid VB is making copies
            If mbShowLong Then
                ' Writing oNN back to the field keeps the edits in moLongNN or moShortNN even if
                ' CNeuralNetwork behaves as a value type.
                moLongNN = oNN
            Else
                moShortNN = oNN
            End If

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            ' Only exceptions for which the filter returns True are caught and logged with the
            ' managed stack plus sError; any other exception propagates to the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sError, False)
        End Try
    End Sub

#End Region

#Region "Automatic Settings"
    ''' <summary>
    ''' Changes the network only when its own Automatic flag is already True. In every case it
    ''' writes the network back and calls DisplaySettings, so callers such as
    ''' chkAutomatic_CheckedChanged must set the flag first.
    ''' </summary>
    Public Sub SetAutomaticSettings(ByVal nInputs As Integer, ByVal bLong As Boolean)
        'purpose: Set automatic neural network settings
        'accepts: num inputs from data collection
        'returns: N/A

        Dim sError As String = String.Empty

        Try

            'check is automatic is set
            Dim oNN As CNeuralNetwork
            Dim nMaxSamples As Integer
            oNN = IIf(bLong, moLongNN, moShortNN)

            ' A network with Automatic off keeps whatever values it holds.
            If oNN.Automatic Then
                oNN.Inputs = nInputs
                ' Hidden layer is 1.5 times the input count; for example, 10 inputs give 15.
                oNN.HiddenNeurons = 1.5 * oNN.Inputs
                oNN.ExtraLayer = False
                oNN.TransferFunction = CNeuralNetwork.enuTransferFunction.enuHyperbolicTangent
                oNN.HiddenNeuronsTwo = 0
                ' Worked example: 10 inputs give 5 * CInt(15) * 11 = 825. CInt rounds half to
                ' even, so 5 inputs give CInt(7.5) = 8, and the result is 5 * 8 * 6 = 240.
                nMaxSamples = 5 * CInt(1.5 * oNN.Inputs) * (oNN.Inputs + 1)
                ' Clamps the value to the range 500 to 20000. For example, 4 inputs give 5 * 6 * 5
                ' = 150, which is raised to 500. 60 inputs give 5 * 90 * 61 = 27450, which is cut
                ' to 20000.
                nMaxSamples = Math.Min(Math.Max(nMaxSamples, 500), 20000)
                oNN.MaxSamples = nMaxSamples
                oNN.Adaptive = True
                oNN.LearningRate = 0.05
                oNN.Momentum = 0.75
                oNN.MaxError = 3
            End If

            'added because stupid VB is making a copy anyway
            If bLong Then
                moLongNN = oNN
            Else
                moShortNN = oNN
            End If

            ' Runs whether or not Automatic was set.
            DisplaySettings()

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sError, False)
        End Try
    End Sub
#End Region

#Region "ValidateInput"
    ''' <summary>
    ''' The result stays False unless every check passes. Each failure uses Exit Try to skip the
    ''' assignment at the end, so only the first failing field is reported, and only when
    ''' bThrowWarnings is True.
    ''' </summary>
    Public Function ValidateInput(ByVal bThrowWarnings As Boolean) As Boolean
        'purpose: Validate input values
        'accepts: - Boolean to show errors (if true) or not (false)
        'returns: True if all controls pass, false if any fail

        Dim sError As String = String.Empty

        Try

            'verify only numeric is entered
            If Not IsNumeric(txtNumIndividuals.Text) OrElse CInt(txtNumIndividuals.Text) < 2 Then
                ' OrElse stops CInt from running on text that IsNumeric rejected. CInt rounds, so
                ' "1.5" becomes 2 and passes.
                If bThrowWarnings Then MsgBox(TL("The 'Num Individuals' value needs to be a numeric value greater than 1!"), MsgBoxStyle.Exclamation, BLOCK)
                Exit Try
            End If
            If Not IsNumeric(txtBarsPriorTo.Text) OrElse CInt(txtBarsPriorTo.Text) < 1 Then
                If bThrowWarnings Then MsgBox(TL("The 'Data Collection Number of Bars' value needs to be a positive numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
                Exit Try
            End If
            ' IsDate parses using the current culture, so the accepted formats depend on the
            ' user's regional settings.
            If Not IsDate(txtLastDate.Text) Then
                If bThrowWarnings Then MsgBox(TL("The 'Data Collection Last Date' value needs to be in date format!"), MsgBoxStyle.Exclamation, BLOCK)
                Exit Try
            End If
            If Not IsNumeric(txtWarmup.Text) OrElse CSng(txtWarmup.Text) < 0 Then
                If bThrowWarnings Then MsgBox(TL("The 'Warm up period' value needs to be a positive numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
                Exit Try
            End If

            ' With discretizing off, an invalid bin count is not an error and is quietly replaced
            ' by 10.
            If Not IsNumeric(txtBins.Text) OrElse CSng(txtBins.Text) < 2 Then
                If chkDicretize.Checked Then
                    If bThrowWarnings Then MsgBox(TL("The 'Number of Bins' value needs to be greater or equal to 2!"), MsgBoxStyle.Exclamation, BLOCK)
                    Exit Try
                Else
                    ' Setting Text raises TextChanged, which DirtyEvent handles. When
                    ' mbInitialized is True, that can run ValidateInput again inside this call.
                    txtBins.Text = "10"
                End If
            End If

            'if not numeric, less than zero, or more or equal than 50 percent, exit
            If Not IsNumeric(txtSamplesOutOfRange.Text) OrElse CInt(txtSamplesOutOfRange.Text) < 0 OrElse CInt(txtSamplesOutOfRange.Text) > 49 Then
                ' Both ends are inclusive: 0 and 49 pass and 50 fails. Text such as "12.7" rounds
                ' to 13 before the range test.
                If bThrowWarnings Then MsgBox(TL("The 'Percent Samples Within Rescaling Range' value needs to be a positive numeric value between 0 and 49!"), MsgBoxStyle.Exclamation, BLOCK)
                Exit Try
            End If
            If Not IsNumeric(txtOutlierStDev.Text) OrElse CSng(txtOutlierStDev.Text) < 0 Then
                If bThrowWarnings Then MsgBox(TL("The 'Outlier Standard Deviation' value needs to be a non-negative numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
                ' Clearing mbInitialized makes DirtyEvent skip validation and saving on later
                ' edits. The outlier check and the checks in ValidateNNSettings do this; the
                ' others leave the flag alone.
                mbInitialized = False
                Exit Try
            End If
            ' ValidateNNSettings shows its own message, so this only stops the chain.
            If Not ValidateNNSettings(bThrowWarnings) Then Exit Try
            If Not IsNumeric(txtIterations.Text) OrElse CInt(txtIterations.Text) < 0 Then
                If bThrowWarnings Then MsgBox(TL("The 'Max Iterations' value needs to be a positive numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
                Exit Try
            End If
            If Not IsNumeric(txtValidation.Text) OrElse CInt(txtValidation.Text) < 0 Then
                If bThrowWarnings Then MsgBox(TL("The 'Cross-Validation Samples' value needs to be a positive numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
                Exit Try
            End If
            If Not IsNumeric(txtGeneralization.Text) OrElse CInt(txtGeneralization.Text) < 0 Then
                If bThrowWarnings Then MsgBox(TL("The 'Generalization Samples' value needs to be a positive numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
                Exit Try
            End If

            ' Reached only after every check above has passed.
            ValidateInput = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sError, False)
        End Try
    End Function

    ''' <summary>
    ''' The result defaults to False, and each failure exits early and also clears mbInitialized.
    ''' Max Samples is always checked. The remaining checks run only when the inputs count is
    ''' positive, so a zero count skips them and returns True.
    ''' </summary>
    Private Function ValidateNNSettings(ByVal bThrowWarnings As Boolean) As Boolean
        'purpose: Validate nn setting input values
        'accepts: - boolean to show error (if true) or not (false)
        'returns: true if all controls pass, or false if any fail

        If Not IsNumeric(txtMaxSamples.Text) OrElse CInt(txtMaxSamples.Text) < 1 Then
            If bThrowWarnings Then MsgBox(TL("The 'Max Samples' value needs to be a positive numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
            mbInitialized = False
            Exit Function
        End If

        ' Unlike the other fields, txtInputs is converted without an IsNumeric test, so
        ' non-numeric text raises an exception that propagates to the caller.
        If CInt(txtInputs.Text) > 0 Then

            If Not IsNumeric(txtHiddenNeurons.Text) OrElse CInt(txtHiddenNeurons.Text) < 1 Then
                If bThrowWarnings Then MsgBox(TL("The 'Hidden Neurons' value needs to be a positive numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
                mbInitialized = False
                Exit Function
            End If

            If Not IsNumeric(txtHiddenNeuronsEL.Text) OrElse CInt(txtHiddenNeuronsEL.Text) < 0 Then
                If bThrowWarnings Then MsgBox(TL("The 'Extra Layer Hidden Neurons' value needs to be a non-negative numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
                mbInitialized = False
                Exit Function
            End If

            ' Strictly positive, so 0 fails here, while Max Error below accepts 0.
            If Not IsNumeric(txtLearningRate.Text) OrElse CSng(txtLearningRate.Text) <= 0 Then
                If bThrowWarnings Then MsgBox(TL("The 'Learning Rate' value needs to be a positive numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
                mbInitialized = False
                Exit Function
            End If

            ' Closed range: 0 and 1 both pass, and 1.01 fails.
            If Not IsNumeric(txtMomentum.Text) OrElse CSng(txtMomentum.Text) < 0 OrElse CSng(txtMomentum.Text) > 1 Then
                If bThrowWarnings Then MsgBox(TL("The 'Momentum' value needs to be a numeric value between 0 and 1!"), MsgBoxStyle.Exclamation, BLOCK)
                mbInitialized = False
                Exit Function
            End If

            If Not IsNumeric(txtMaxError.Text) OrElse CSng(txtMaxError.Text) < 0 Then
                If bThrowWarnings Then MsgBox(TL("The 'Max Error' value needs to be a non-negative numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
                mbInitialized = False
                Exit Function
            End If

        End If

        ValidateNNSettings = True

    End Function

    ''' <summary>
    ''' Shared change handler for most general, network and convergence fields. Until mbInitialized
    ''' is True, an edit only marks the form dirty. After that, each edit runs a silent validation
    ''' and saves the general settings only when it passes. mbDirty is set even when validation
    ''' fails. optDynamic is listed here and also has its own handler, so both run on one change.
    ''' </summary>
    Private Sub DirtyEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMaxSamples.TextChanged, txtLearningRate.TextChanged, txtMomentum.TextChanged, txtMaxError.TextChanged, txtHiddenNeurons.TextChanged, txtHiddenNeuronsEL.TextChanged, lstTransferFunction.SelectedIndexChanged, optStatic.CheckedChanged, optDynamic.CheckedChanged, lstDynamicStep.SelectedIndexChanged, optOneSymbol.CheckedChanged, optAllSymbols.CheckedChanged, optIndividual.CheckedChanged, txtNumIndividuals.TextChanged, optCluster.CheckedChanged, optHigh.CheckedChanged, optMedium.CheckedChanged, optLow.CheckedChanged, txtSamplesOutOfRange.TextChanged, txtBarsPriorTo.TextChanged, txtWarmup.TextChanged, txtLastDate.TextChanged, optAdaptive.CheckedChanged, txtIterations.TextChanged, txtValidation.TextChanged, txtGeneralization.TextChanged, txtOutlierStDev.TextChanged, chkGeneralization.CheckedChanged, txtBins.TextChanged

        'purpose: Enable / disable to save button, mark dirty
        'accepts: sender, event args
        'returns: n/a

        Dim sError As String = String.Empty

        Try

            If mbInitialized Then
                If ValidateInput(False) Then SaveGeneralSettings()
            End If

            mbDirty = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sError, True)
        End Try

    End Sub
#End Region

#Region "Checkbox Checkchanges"
    Private Sub chkDataMining_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDataMining.CheckedChanged

        Dim sError As String = String.Empty

        Try

            ' Turning data mining on disables both the network frame and the convergence frame,
            ' and turning it off enables them again.
            fraNNSettings.Enabled = Not chkDataMining.Checked
            fraConvergenceSettings.Enabled = Not chkDataMining.Checked

            mbDirty = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sError, True)
        End Try

    End Sub

    ''' <summary>
    ''' Does nothing, and does not mark the form dirty, while mbEditable is False. Otherwise it
    ''' stores the checkbox state on the network currently shown before calling
    ''' SetAutomaticSettings, which acts only when that flag is True. Unchecking keeps the current
    ''' values and just re-enables controls.
    ''' </summary>
    Private Sub chkAutomatic_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAutomatic.CheckedChanged
        'purpose: disable almost all controls
        'accepts: event args
        'returns: n/a
        Dim sError As String = String.Empty

        Try

            'no action
            If Not mbEditable Then Exit Sub

            Dim nInputs As Integer
            If mbShowLong Then
                moLongNN.Automatic = chkAutomatic.Checked
                nInputs = moLongNN.Inputs
            Else
                moShortNN.Automatic = chkAutomatic.Checked
                nInputs = moShortNN.Inputs
            End If

            If chkAutomatic.Checked Then
                ' Uses the Inputs value already stored on the network, not a fresh count from data
                ' collection.
                SetAutomaticSettings(nInputs, mbShowLong)
                DisplaySettings()
            End If

            EnableControls()
            mbDirty = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sError, True)
        End Try
    End Sub

    ''' <summary>
    ''' CheckedChanged also fires when the option is cleared. The If acts only on the option being
    ''' selected, while mbDirty is set on both events. Unlike the long and short options, this
    ''' leaves mbShowLong and lstShowSettings unchanged.
    ''' </summary>
    Private Sub optBoth_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optBoth.CheckedChanged
        'purpose: Enable / disable to save button, mark dirty
        'accepts: event args
        'returns: n/a
        Dim sError As String = String.Empty

        Try

            If optBoth.Checked Then
                ' Both networks always carry the same TrainFor value.
                moLongNN.TrainFor = CNeuralNetwork.enuTrainFor.enuBoth
                moShortNN.TrainFor = CNeuralNetwork.enuTrainFor.enuBoth
            End If

            mbDirty = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sError, True)
        End Try

    End Sub

    Private Sub optLongs_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optLongs.CheckedChanged
        'purpose: Enable / disable to save button, mark dirty
        'accepts: event args
        'returns: n/a
        Dim sError As String = String.Empty

        Try
            If optLongs.Checked Then
                moLongNN.TrainFor = CNeuralNetwork.enuTrainFor.enuLong
                moShortNN.TrainFor = CNeuralNetwork.enuTrainFor.enuLong
                lstShowSettings.SelectedIndex = 0
                ' From here on, SaveSettings writes into moLongNN; the short handler below
                ' switches both the list and this flag to the short side.
                mbShowLong = True
            End If

            mbDirty = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sError, True)
        End Try

    End Sub

    Private Sub optShorts_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optShorts.CheckedChanged
        'purpose: Enable / disable to save button, mark dirty
        'accepts: event args
        'returns: n/a

        Dim sError As String = String.Empty

        Try
            If optShorts.Checked Then
                moLongNN.TrainFor = CNeuralNetwork.enuTrainFor.enuShort
                moShortNN.TrainFor = CNeuralNetwork.enuTrainFor.enuShort
                lstShowSettings.SelectedIndex = 1
                mbShowLong = False
            End If

            mbDirty = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sError, True)
        End Try

    End Sub

    Private Sub optBacktest_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optBacktest.CheckedChanged
        'purpose: Enable / disable to save button, mark dirty
        'accepts: event args
        'returns: n/a

        Dim sError As String = String.Empty

        Try
            ' Both fields follow optCustomDate rather than optBacktest. The last date can be
            ' edited only when mdelAddParam is Nothing.
            txtBarsPriorTo.Enabled = (optCustomDate.Checked)
            txtLastDate.Enabled = (optCustomDate.Checked And (mdelAddParam Is Nothing))
            mbDirty = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sError, True)
        End Try
    End Sub

    Private Sub optDynamic_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optDynamic.CheckedChanged

        Dim sError As String = String.Empty

        Try
            ' When mdelAddParam is set, the option is forced back to the stored Dynamic value, so
            ' it cannot be changed. The nested event this raises takes the same branch and sets
            ' the same value.
            If Not mdelAddParam Is Nothing Then
                optDynamic.Checked = moLongNN.Dynamic
                Exit Sub
            End If

            ' Dynamic mode forces a custom date and then disables the backtest option and the last
            ' date field, while enabling the step list.
            If optDynamic.Checked Then optCustomDate.Checked = True

            optBacktest.Enabled = Not optDynamic.Checked
            lstDynamicStep.Enabled = optDynamic.Checked
            lblPriorTo.Enabled = Not optDynamic.Checked
            txtLastDate.Enabled = Not optDynamic.Checked

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sError, True)
        End Try
    End Sub

    Private Sub optCluster_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optCluster.CheckedChanged
        Dim sError As String = String.Empty

        Try
            ' Same pattern: when mdelAddParam is set, the option is forced back to
            ' moLongNN.Cluster. moShortNN is not consulted.
            If mdelAddParam Is Nothing Then Exit Sub
            optCluster.Checked = moLongNN.Cluster

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sError, True)
        End Try
    End Sub


    Private Sub optAllSymbols_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optAllSymbols.CheckedChanged
        Dim sError As String = String.Empty

        Try
            ' When mdelAddParam is set, the option is forced back to moLongNN.Global.
            If mdelAddParam Is Nothing Then Exit Sub
            optAllSymbols.Checked = moLongNN.Global

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sError, True)
        End Try

    End Sub

    Private Sub optPrecision_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optLow.CheckedChanged, optMedium.CheckedChanged, optHigh.CheckedChanged
        Dim sError As String = String.Empty

        Try
            ' Selecting one option clears the others, which raises their events again. Each
            ' re-entry selects the same stored option, so it settles. A Precision outside the
            ' three cases leaves the selection unchanged.
            If mdelAddParam Is Nothing Then Exit Sub
            Select Case moLongNN.Precision
                Case enuNNPrecision.ePrecisionLow : optLow.Checked = True
                Case enuNNPrecision.ePrecisionMedium : optMedium.Checked = True
                Case enuNNPrecision.ePrecisionHigh : optHigh.Checked = True
            End Select

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sError, True)
        End Try
    End Sub

    Private Sub lstDynamicStep_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstDynamicStep.SelectedIndexChanged
        Dim sError As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub
            ' The list order swaps the last two steps: stored 5 selects index 4, and stored 4
            ' selects index 5. For example, DynamicStep 5 shows the fifth item. Other values leave
            ' the selection unchanged.
            Select Case CInt(moLongNN.DynamicStep)
                Case 0 : lstDynamicStep.SelectedIndex = 0
                Case 1 : lstDynamicStep.SelectedIndex = 1
                Case 2 : lstDynamicStep.SelectedIndex = 2
                Case 3 : lstDynamicStep.SelectedIndex = 3
                Case 5 : lstDynamicStep.SelectedIndex = 4
                Case 4 : lstDynamicStep.SelectedIndex = 5
            End Select

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sError, True)
        End Try
    End Sub

    Private Sub lstTransferFunction_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstTransferFunction.SelectedIndexChanged
        Dim sError As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub
            ' Chooses the network by lstShowSettings rather than mbShowLong, with index 0 meaning
            ' long. It maps the stored value straight to a list index, the reverse of
            ' SaveSettings.
            If lstShowSettings.SelectedIndex = 0 Then : lstTransferFunction.SelectedIndex = moLongNN.TransferFunction
            Else : lstTransferFunction.SelectedIndex = moShortNN.TransferFunction
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sError, True)
        End Try
    End Sub

#End Region

End Class
