' Trains a single-output feed-forward network that has one hidden layer, or two when mbExtraLayer
' is set, by adjusting weight arrays shared across the partial class. InitializeNetwork sizes and
' randomizes the weights. PerformOnlineTrain feeds records one at a time to OnlineTrain, while
' PerformBatchTrain repeats BatchTrain over whole epochs and uses CalculateCertainty scores to
' decide when to stop. CheckConvergence guards both loops by rejecting missing or NaN weights, so
' InitializeNetwork must run first or training stops at once. Before the batch loop starts,
' CalculateExtremeTargets flags outlier targets and InitializeAdaptiveLearningRates prepares a
' learning rate for each weight.
Imports VTNeuralNetworkSolver110.CNeuralNetwork
Imports ZenveLor.modDeclares
Imports ZenveLor.modEnumerations
Imports ZenveLor.modMain
Imports ZenveLor.modOTError
Imports System.Runtime.InteropServices
Imports VelnoMex.modFunctions
Imports VelnoMex.C32

Partial Public Class CNeuralNetwork


    ''' <summary>
    ''' Allocates and randomizes all weight arrays for the current layer sizes, so it must run again
    ''' after mnNumInputs, mnNumHiddenNeurons, mnNumHiddenNeuronsTwo or mbExtraLayer change. Every
    ''' incoming-weight matrix gets one extra row at its highest index for the bias input.
    ''' </summary>
    Public Sub InitializeNetwork()
        Dim sVerboseInfo As String = String.Empty
        Try

            ' The first dimension runs 0..mnNumInputs, one more than the inputs; row mnNumInputs
            ' holds the bias weight of each hidden neuron, which OnlineTrain updates separately.
            ReDim mafWih(mnNumInputs, mnNumHiddenNeurons - 1)
            ' These two copies are sized like mafWih but are left at zero here.
            ReDim mafWih_1(mnNumInputs, mnNumHiddenNeurons - 1)
            ReDim mafWih_2(mnNumInputs, mnNumHiddenNeurons - 1)

            ReDim mafNet(mnNumHiddenNeurons - 1)

            Dim h, i As Integer

            ' Randomize seeds Rnd from the system timer, so each call gives different starting
            ' weights.
            Randomize()
            'Initialize the weights randomly between -1 and 1
            For h = 0 To mnNumInputs
                For i = 0 To mnNumHiddenNeurons - 1
                    ' Rnd returns a value in [0, 1), so Rnd() * 2 - 1 lies in [-1, 1); for
                    ' example, 0.75 becomes 0.5.
                    mafWih(h, i) = Rnd() * 2 - 1
                Next i
            Next h


            If mbExtraLayer Then
                ' In the second hidden layer, row mnNumHiddenNeurons carries the bias, and mafWho
                ' holds one weight per second-layer neuron plus the output bias at index
                ' mnNumHiddenNeuronsTwo.
                ReDim mafWhh(mnNumHiddenNeurons, mnNumHiddenNeuronsTwo - 1)
                ReDim mafWho(mnNumHiddenNeuronsTwo)
                ReDim mafNet2(mnNumHiddenNeuronsTwo - 1)

                For h = 0 To mnNumHiddenNeurons
                    For i = 0 To mnNumHiddenNeuronsTwo - 1
                        mafWhh(h, i) = Rnd() * 2 - 1
                    Next i
                Next h

                For h = 0 To mnNumHiddenNeuronsTwo
                    mafWho(h) = Rnd() * 2 - 1
                Next h
            Else

                ' With a single hidden layer, mafWho has one weight per hidden neuron and the
                ' output bias at index mnNumHiddenNeurons.
                ReDim mafWho(mnNumHiddenNeurons)
                For i = 0 To mnNumHiddenNeurons
                    mafWho(i) = Rnd() * 2 - 1
                Next
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sVerboseInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sVerboseInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the weights exist and none is NaN; converged here means the numbers
    ''' are still usable, not that the error has settled. Both training loops call it before each
    ''' step and stop when it returns False.
    ''' </summary>
    Public Function CheckConvergence() As Boolean
        Dim sVerboseInfo As String = String.Empty
        Dim i As Integer
        Dim j As Integer

        Try

            ' Before InitializeNetwork runs the arrays are Nothing, and this reports failure
            ' instead of letting the loops below index them.
            If mafWih Is Nothing Or mafWho Is Nothing Then
                Return False
            End If

            'Check convergence
            For i = 0 To mnNumInputs
                For j = 0 To mnNumHiddenNeurons - 1
                    ' NaN is detected through its string form, because NaN never equals itself
                    ' under a direct = comparison.
                    If CStr(mafWih(i, j)) = "NaN" Then
                        Return False
                    End If
                Next j
            Next i


            If mbExtraLayer Then
                For i = 0 To mnNumHiddenNeurons
                    For j = 0 To mnNumHiddenNeuronsTwo - 1
                        If CStr(mafWhh(i, j)) = "NaN" Then
                            Return False
                        End If
                    Next j
                Next i

                For j = 0 To mnNumHiddenNeuronsTwo
                    If CStr(mafWho(j)) = "NaN" Then
                        Return False
                    End If
                Next j
            Else

                For i = 0 To mnNumHiddenNeurons
                    If CStr(mafWho(i)) = "NaN" Then
                        Return False
                    End If
                Next i
            End If

            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sVerboseInfo)
            ' When the filter accepts the exception, it is logged and control falls out of the
            ' function, which then returns the default False and stops the caller's loop the same
            ' way a NaN weight would.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sVerboseInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Trains on each record in turn: the first mnNumInputs columns of row nRecord supply the
    ''' inputs and afTarget(nRecord) supplies the target, so afTarget.Length sets the record count.
    ''' Returns True when training stopped on mbQuit, and the default False after all records or on
    ''' a logged exception.
    ''' </summary>
    Public Function PerformOnlineTrain(ByVal afDataSet(,) As Single, _
    ByVal afTarget() As Single) As Boolean
        Dim sVerboseInfo As String = String.Empty
        Try

            Dim j, nRecord As Integer
            Dim afInputs(mnNumInputs - 1) As Single
            Dim fTarget As Single

            goProcess.PauseQueue(True)

            For nRecord = 0 To afTarget.Length - 1

                For j = 0 To mnNumInputs - 1
                    afInputs(j) = afDataSet(nRecord, j)
                Next

                fTarget = afTarget(nRecord)

                'Train with the same info multiple times
                For j = 1 To ONLINE_TRAINING_ITERS
                    ' The weights are checked before every one of the ONLINE_TRAINING_ITERS
                    ' repetitions, so a NaN produced by one update stops the next update.
                    If CheckConvergence() Then
                        OnlineTrain(afInputs, fTarget)
                        RaiseEvent OTRun(nRecord)
                    Else
                        ' mbQuit is a shared field, so setting it also ends PerformBatchTrain's
                        ' loop, and while it stays set this method returns after its first record.
                        mbQuit = True
                        Exit For
                    End If
                Next j

                If mbQuit Then
                    Return True
                End If
                ' Yields after each record so pending events are processed between records.
                goProcess.DoEvents(True)

            Next nRecord

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sVerboseInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sVerboseInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Performs one backpropagation step on a single record with a linear output: the error is
    ''' fTarget minus RunNetwork's result, and mafNet and mafNet2 are read as the transfer-function
    ''' outputs y. All deltas are computed from the weights before any weight changes, so the delta
    ''' loops must stay ahead of the update loops. If mnTransferFunction matches neither case, the
    ''' deltas stay zero and only the output weights and output bias move.
    ''' </summary>
    Public Sub OnlineTrain(ByVal afInputs() As Single, ByVal fTarget As Single)
        Dim sVerboseInfo As String = String.Empty
        Try
            Dim i As Integer
            Dim j As Integer
            Dim fError As Double
            Dim afDelta_ih(mnNumHiddenNeurons - 1) As Double
            Dim afDelta_ho() As Double

            If mbExtraLayer Then
                ReDim afDelta_ho(mnNumHiddenNeuronsTwo - 1)

                'Get the error value with the current set of synaptic weights
                fError = fTarget - RunNetwork(afInputs)

                'For output layer
                For i = 0 To mnNumHiddenNeuronsTwo - 1

                    ' Each second-layer delta is the transfer-function slope at that neuron times
                    ' the error passed back through its output weight; for example, tanh with y =
                    ' 0.5, weight 0.4 and error 0.2 gives 0.75 * 0.08 = 0.06.
                    Select Case mnTransferFunction
                        Case enuTransferFunction.enuHyperbolicTangent
                            'derivative of tanh is (1-(tanh(x))^2) = 1-(y^2)
                            'but, we have already used y=tanh(x), therefore
                            'dy/dx = 1-(y^2)
                            afDelta_ho(i) = CSng((1 - mafNet2(i) ^ 2) * (mafWho(i) * fError))

                        Case enuTransferFunction.enuSigmoid
                            'derivative of sigmoid is (sigmoid(x)*(1-sigmoid(x)))
                            'but, we have already used y=sigmoid(x), therefore
                            'dy/dx = y*(1-y)
                            afDelta_ho(i) = mafNet2(i) * (1 - mafNet2(i)) * (mafWho(i) * fError)
                    End Select
                Next i

                'delta_ih(i)
                For i = 0 To mnNumHiddenNeurons - 1

                    ' Each first-layer delta sums the error sent back from every second-layer
                    ' neuron through mafWhh; afDelta_ih starts at zero because it is dimensioned
                    ' fresh on each call.
                    For j = 0 To mnNumHiddenNeuronsTwo - 1
                        Select Case mnTransferFunction
                            Case enuTransferFunction.enuHyperbolicTangent
                                'derivative of tanh is (1-(tanh(x))^2) = 1-(y^2)
                                'but, we have already used y=tanh(x), therefore
                                'dy/dx = 1-(y^2)
                                afDelta_ih(i) = CSng(afDelta_ih(i) + ((1 - mafNet(i) ^ 2) * (mafWhh(i, j) * afDelta_ho(j))))

                            Case enuTransferFunction.enuSigmoid
                                'derivative of sigmoid is (sigmoid(x)*(1-sigmoid(x)))
                                'but, we have already used y=sigmoid(x), therefore
                                'dy/dx = y*(1-y)
                                afDelta_ih(i) = afDelta_ih(i) + (mafNet(i) * (1 - mafNet(i)) * (mafWhh(i, j) * afDelta_ho(j)))
                        End Select
                    Next j

                Next i

                'Weights from hidden to output
                mafWho(mnNumHiddenNeuronsTwo) = mafWho(mnNumHiddenNeuronsTwo) + (mfLearningRate * 1.0F * fError)

                ' Each output weight moves by rate times the feeding activation times the error,
                ' which lowers the squared error because fError is target minus output; for
                ' example, rate 0.1, activation 0.5 and error 0.2 add 0.01. Hidden-layer steps are
                ' divided by the size of the layer they feed, and the bias rows use an input of 1.
                For i = 0 To mnNumHiddenNeuronsTwo - 1
                    mafWho(i) = mafWho(i) + (mfLearningRate * mafNet2(i) * fError)
                    mafWhh(mnNumHiddenNeurons, i) = mafWhh(mnNumHiddenNeurons, i) + (mfLearningRate * 1.0F * afDelta_ho(i) / mnNumHiddenNeuronsTwo)
                Next i

                ' mafWhh was already read for afDelta_ih above, so changing it here does not
                ' affect this step's deltas.
                For i = 0 To mnNumHiddenNeurons - 1
                    For j = 0 To mnNumHiddenNeuronsTwo - 1
                        mafWhh(i, j) = mafWhh(i, j) + (mfLearningRate * mafNet(i) * afDelta_ho(j) / mnNumHiddenNeuronsTwo)
                    Next j

                    'Bias weights (from the bias input to the hidden layer)
                    mafWih(mnNumInputs, i) = mafWih(mnNumInputs, i) + (mfLearningRate * 1.0F * afDelta_ih(i) / mnNumHiddenNeurons)
                Next i

                'Weights from input nodes to hidden nodes
                For i = 0 To mnNumInputs - 1
                    ' Each input-to-hidden step scales by its own input value, so an input of zero
                    ' leaves its weights unchanged.
                    For j = 0 To mnNumHiddenNeurons - 1
                        mafWih(i, j) = mafWih(i, j) + (mfLearningRate * afInputs(i) * afDelta_ih(j) / mnNumHiddenNeurons)
                    Next j
                Next i
            Else

                'Get the error value with the current set of synaptic weights
                fError = fTarget - RunNetwork(afInputs)

                'delta_ih(i)
                For i = 0 To mnNumHiddenNeurons - 1
                    ' Without the extra layer, the hidden delta comes straight from the output
                    ' error through mafWho, using the same derivative forms as above.
                    Select Case mnTransferFunction
                        Case enuTransferFunction.enuHyperbolicTangent
                            'derivative of tanh is (1-(tanh(x))^2) = 1-(y^2)
                            'but, we have already used y=tanh(x), therefore
                            'dy/dx = 1-(y^2)
                            afDelta_ih(i) = CSng((1 - mafNet(i) ^ 2) * (mafWho(i) * fError))
                        Case enuTransferFunction.enuSigmoid
                            'derivative of sigmoid is (sigmoid(x)*(1-sigmoid(x)))
                            'but, we have already used y=sigmoid(x), therefore
                            'dy/dx = y*(1-y)
                            afDelta_ih(i) = mafNet(i) * (1 - mafNet(i)) * (mafWho(i) * fError)
                    End Select
                Next i

                'Weights from hidden to output
                mafWho(mnNumHiddenNeurons) = mafWho(mnNumHiddenNeurons) + (mfLearningRate * 1.0F * fError)

                ' mafWho was read above for the deltas, so updating it here keeps the whole step
                ' based on the old weights.
                For i = 0 To mnNumHiddenNeurons - 1
                    mafWho(i) = mafWho(i) + (mfLearningRate * mafNet(i) * fError)
                    'Bias weights (from the bias input to the hidden layer)
                    mafWih(mnNumInputs, i) = mafWih(mnNumInputs, i) + (mfLearningRate * 1.0F * afDelta_ih(i) / mnNumHiddenNeurons)
                Next i

                'Weights from input nodes to hidden nodes
                For i = 0 To mnNumInputs - 1
                    For j = 0 To mnNumHiddenNeurons - 1
                        mafWih(i, j) = mafWih(i, j) + (mfLearningRate * afInputs(i) * afDelta_ih(j) / mnNumHiddenNeurons)
                    Next j
                Next i
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sVerboseInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sVerboseInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs BatchTrain epoch after epoch, up to mnNumEpochs, and stores one score per epoch from
    ''' index 1 in afCertainty, and also in the validation and generalization arrays when those
    ''' modes are on; index 0 stays zero. nLastEpoch receives the number of epochs actually run.
    ''' Returns True when training ended through mbQuit or NaN weights, and False otherwise.
    ''' </summary>
    Public Function PerformBatchTrain(ByVal afDataSet(,) As Single, _
                                      ByVal afTarget() As Single, _
                                      ByVal afDataValidation(,) As Single, _
                                      ByVal afTargetValidation() As Single, _
                                      ByVal afDataGeneralization(,) As Single, _
                                      ByVal afTargetGeneralization() As Single, _
                                      ByRef afCertainty() As Single, _
                                      ByRef afValidationCertainty() As Single, _
                                      ByRef afGeneralizationCertainty() As Single, _
                                      ByRef nLastEpoch As Integer, _
                                      ByVal bCheckConvergence As Boolean, _
                                      ByVal bLong As Boolean, _
                                      ByVal sUniqueID As String, _
                                      ByVal sSymbol As String, _
                                      ByVal dEndDate As Date, _
                                      ByVal nIndividual As Integer) As Boolean

        Dim sVerboseInfo As String = String.Empty
        Try
            ' Starts at negative infinity so the first validation score always counts as the best
            ' so far.
            Dim fCurrBestValidationError As Single = Single.NegativeInfinity
            Dim nIteration As Integer
            Dim abOutlier() As Boolean
            Dim bImprove As Boolean
            Dim bConverged As Boolean
            Dim bTargetsConverged As Boolean

            ' Sized 0..mnNumEpochs because nIteration starts at 1 and reaches at most mnNumEpochs.
            ReDim afCertainty(mnNumEpochs)
            If mbValidation Then
                ReDim afValidationCertainty(mnNumEpochs)
            End If

            If mbGeneralization Then
                ReDim afGeneralizationCertainty(mnNumEpochs)
            End If

            InitializeAdaptiveLearningRates()

            ' Flags in abOutlier the training targets that lie far from their mean; abOutlier is
            ' then passed to BatchTrain on every epoch.
            CalculateExtremeTargets(afTarget, afTargetValidation, afTargetGeneralization, abOutlier)

            Do
                nIteration = nIteration + 1

                BatchTrain(afDataSet, afTarget, abOutlier)

                ' Training certainty is rounded to mnPrecision places so the plateau test below
                ' treats tiny changes as equal; the validation and generalization scores are kept
                ' unrounded.
                afCertainty(nIteration) = Math.Round(CalculateCertainty(afDataSet, afTarget), mnPrecision)

                If mbValidation Then
                    afValidationCertainty(nIteration) = CalculateCertainty(afDataValidation, afTargetValidation)
                End If

                If mbGeneralization Then
                    afGeneralizationCertainty(nIteration) = CalculateCertainty(afDataGeneralization, afTargetGeneralization)
                End If
                RaiseEvent BTRun(nIteration, afCertainty)

                If mbValidation Then
                    ' After 50 epochs, validation counts as finished once its certainty falls
                    ' below the value from ONLINE_TRAINING_ITERS epochs earlier, meaning the fit
                    ' to held-out data has got worse.
                    If nIteration > 50 Then
                        bTargetsConverged = afValidationCertainty(nIteration) < afValidationCertainty(nIteration - ONLINE_TRAINING_ITERS)
                    End If

                    'Validation Early stop
                    If fCurrBestValidationError < afValidationCertainty(nIteration) Then
                        ' Keeps the highest validation certainty seen so far, since a higher score
                        ' means a better fit.
                        fCurrBestValidationError = afValidationCertainty(nIteration)
                        bImprove = True

                    Else
                        bImprove = False
                    End If
                Else
                    ' Without validation, training counts as finished when three consecutive
                    ' rounded certainties match; for example, with mnPrecision = 2 the values
                    ' 85.121, 85.124 and 85.118 all become 85.12.
                    If nIteration > 2 Then
                        bTargetsConverged = afCertainty(nIteration) = afCertainty(nIteration - 1) And _
                                            afCertainty(nIteration - 1) = afCertainty(nIteration - 2)
                    End If

                    'Non-Validation Early Stop
                    bImprove = nIteration Mod ONLINE_TRAINING_ITERS = 0
                End If

                ' bConverged holds whether to keep going. It is True only while epochs remain,
                ' mbQuit is clear and the weights are valid, and, when bCheckConvergence is set,
                ' the plateau or validation test has not fired. VB's And evaluates every operand,
                ' so CheckConvergence runs every epoch.
                If bCheckConvergence Then
                    bConverged = nIteration < mnNumEpochs And Not bTargetsConverged And Not mbQuit And CheckConvergence()
                Else
                    bConverged = nIteration < mnNumEpochs And Not mbQuit And CheckConvergence()
                End If

                'Yield
                goProcess.DoEvents(True)
            Loop Until bConverged = False

            nLastEpoch = nIteration


            ' Checked again because the loop also ends normally when the epochs run out; only a
            ' quit or broken weights yields True.
            If Me.mbQuit Or Not Me.CheckConvergence() Then
                Return True
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sVerboseInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sVerboseInfo, False)
        End Try
    End Function


    ''' <summary>
    ''' Gives every weight, bias rows included, its own learning rate starting at mfLearningRate,
    ''' and a zeroed running-average gradient. Because the averages start at zero, the first
    ''' AdaptLearningRate call for a weight leaves its rate unchanged.
    ''' </summary>
    Private Sub InitializeAdaptiveLearningRates()
        Dim i, j, t As Integer

        'for input to hidden
        ReDim mafAvgGradWih(mnNumInputs, mnNumHiddenNeurons - 1)
        ReDim mafLRateih(mnNumInputs, mnNumHiddenNeurons - 1)

        'Weight vector from input to hidden neurons
        For j = 0 To mnNumHiddenNeurons - 1
            'To learning rate of the bias
            For t = 0 To mnNumInputs
                mafLRateih(t, j) = mfLearningRate
            Next t
        Next j

        If mbExtraLayer Then
            'for hidden to hidden
            ReDim mafAvgGradWhh(mnNumHiddenNeurons, mnNumHiddenNeuronsTwo - 1)
            ReDim mafLRatehh(mnNumHiddenNeurons, mnNumHiddenNeuronsTwo - 1)

            'Weight vector from hidden to hidden neurons
            For i = 0 To mnNumHiddenNeurons
                For j = 0 To mnNumHiddenNeuronsTwo - 1
                    mafLRatehh(i, j) = mfLearningRate
                Next j
            Next i
        End If

        'for hidden to output
        ReDim mafAvgGradWho(IIf(mbExtraLayer, mnNumHiddenNeuronsTwo, mnNumHiddenNeurons))
        ' The output arrays follow whichever hidden layer feeds the output, plus one slot for the
        ' output bias.
        ReDim mafLRateho(IIf(mbExtraLayer, mnNumHiddenNeuronsTwo, mnNumHiddenNeurons))

        'Weight vector from hidden to output
        For j = 0 To IIf(mbExtraLayer, mnNumHiddenNeuronsTwo, mnNumHiddenNeurons)
            mafLRateho(j) = mfLearningRate
        Next j
    End Sub


    ''' <summary>
    ''' Scores a data set as 100 * (1 - SSE / sum of squared targets) using the current weights. For
    ''' example, targets 1 and 2 (sum of squares 5) with outputs 1 and 1.5 give SSE 0.25 and a score
    ''' of 95. The score is measured against the raw targets, not their spread around the mean, and
    ''' it goes negative when SSE exceeds the targets' sum of squares.
    ''' </summary>
    Public Function CalculateCertainty(ByVal afDataSet(,) As Single, ByVal afTarget() As Single) As Double
        Dim sVerboseInfo As String = String.Empty
        Try
            Dim nRecord, nInput As Integer
            Dim fError, fOutput As Double
            Dim fErrorTotal, fTarget, fSSTarget As Double
            Dim afInputs(mnNumInputs - 1) As Single

            ' afTarget.Length sets the record count, so afDataSet needs at least that many rows
            ' and mnNumInputs columns.
            For nRecord = 0 To afTarget.Length - 1

                For nInput = 0 To mnNumInputs - 1
                    afInputs(nInput) = afDataSet(nRecord, nInput)
                Next

                fTarget = afTarget(nRecord)

                'Run the network
                fOutput = RunNetwork(afInputs)

                'Calculate the error
                fError = (fTarget - fOutput)

                'Get the sum-of-squares error
                fErrorTotal = fErrorTotal + (fError ^ 2)

                'Get the sum-of-squares of targets

                fSSTarget += fTarget ^ 2
            Next

            ' With no records, or only zero targets, the ratio is undefined, so the method returns
            ' 0 instead of dividing by zero.
            If fSSTarget = 0.0 Then
                Return 0.0
            Else
                Return 100 * (1 - (fErrorTotal / fSSTarget))
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sVerboseInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sVerboseInfo, False)
        End Try

    End Function


    ''' <summary>
    ''' Sets fMaxError and fMinError to the mean output error plus and minus mfMaxError sample
    ''' standard deviations. It runs the network twice per record, once for the mean and once for
    ''' the spread. afTarget and afDataSet must hold at least nNumRecs records.
    ''' </summary>
    Private Function CalculateExtremeErrors(ByVal afDataSet(,) As Single, ByVal afTarget() As Single, ByVal nNumRecs As Integer, _
        ByRef fMaxError As Double, ByRef fMinError As Double) As Boolean
        Dim i, nRecord As Integer
        Dim fError As Double
        Dim afInputs(mnNumInputs - 1) As Single
        Dim fTarget As Single
        Dim fStDev As Double
        Dim fErrorMean As Double
        Dim fSumSquares As Double

        For nRecord = 0 To nNumRecs - 1
            fTarget = afTarget(nRecord)

            For i = 0 To mnNumInputs - 1
                afInputs(i) = afDataSet(nRecord, i)
            Next

            'Run the network
            fError = fTarget - RunNetwork(afInputs)

            'Get the sum of errors
            fErrorMean = fErrorMean + fError
        Next

        fErrorMean = fErrorMean / nNumRecs

        'Compute standard deviation as normal
        For nRecord = 0 To nNumRecs - 1
            For i = 0 To mnNumInputs - 1
                afInputs(i) = afDataSet(nRecord, i)
            Next

            fError = afTarget(nRecord) - RunNetwork(afInputs)
            fSumSquares = fSumSquares + ((fError - fErrorMean) ^ 2)
        Next

        ' With a single record the standard deviation stays 0, so both bounds equal the mean
        ' error.
        If nNumRecs > 1 Then
            fStDev = Math.Sqrt(fSumSquares / (nNumRecs - 1))
        End If

        ' For example, mean error 0.1, standard deviation 0.2 and mfMaxError 2 give bounds 0.5 and
        ' -0.3; both are rounded to Single precision.
        fMaxError = CSng(fErrorMean + (mfMaxError * fStDev))
        fMinError = CSng(fErrorMean - (mfMaxError * fStDev))

        Return True
    End Function

    ''' <summary>
    ''' Flags in abOutlier each target that lies strictly outside the mean plus or minus
    ''' mfOutlierStDev sample standard deviations; fStDev ends up holding the mean and fProxySum the
    ''' standard deviation. When afTarget is Nothing, the method returns False and leaves abOutlier
    ''' untouched. For example, targets 1, 2 and 3 with mfOutlierStDev 0.5 give mean 2, deviation 1
    ''' and bounds 1.5 and 2.5, so the first and last targets are flagged.
    ''' </summary>
    Private Function CalculateExtremeTargets(ByRef afTarget() As Single, ByRef afTargetVal() As Single, ByRef afTargetGen() As Single, _
        ByRef abOutlier() As Boolean) As Boolean

        If afTarget Is Nothing Then
            Return False
        End If

        Dim i As Integer
        Dim fStDev As Double
        Dim fOutlierPos As Single
        Dim fOutlierNeg As Single
        Dim nOutlier As Integer
        Dim nNumRecs As Integer

        nNumRecs = afTarget.Length
        ' Every flag starts False, and only records beyond a bound are set.
        ReDim abOutlier(nNumRecs - 1)

        'Compute standard deviation as normal
        For i = 0 To nNumRecs - 1
            fStDev = fStDev + afTarget(i)
        Next

        ' An empty array gives 0 / 0 = NaN here; every comparison with NaN is False, so no record
        ' is flagged.
        fStDev = fStDev / nNumRecs
        Dim fProxySum As Double

        For i = 0 To nNumRecs - 1
            fProxySum = fProxySum + ((afTarget(i) - fStDev) ^ 2)
        Next

        ' With one record the squared sum is already 0, so skipping the division leaves a
        ' deviation of 0; the bounds then equal the lone target and nothing is flagged.
        If nNumRecs > 1 Then
            fProxySum = Math.Sqrt(fProxySum / (nNumRecs - 1))
        End If


        fOutlierPos = fStDev + mfOutlierStDev * fProxySum
        fOutlierNeg = fStDev - mfOutlierStDev * fProxySum

        For i = 0 To nNumRecs - 1

            If afTarget(i) > fOutlierPos Then
                abOutlier(i) = True
                nOutlier = nOutlier + 1
            End If

            If afTarget(i) < fOutlierNeg Then
                abOutlier(i) = True
                nOutlier = nOutlier + 1
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Adjusts one weight's learning rate by comparing the sign of its current gradient with its
    ''' running average. Same sign adds C4 (0.01), opposite sign multiplies the rate by C2 (0.8),
    ''' and a zero product leaves it alone. The average then becomes C1 * gradient + C3 * old
    ''' average, with C1 = 1 - 0.8. For example, rate 0.1, average 0.5 and gradient 0.3 give rate
    ''' 0.11 and average 0.46, while gradient -0.3 gives rate 0.08 and average 0.34.
    ''' </summary>
    Private Sub AdaptLearningRate(ByVal fGradW As Double, ByRef fAvgGradW As Double, ByRef fLearningRate As Single)

        Dim fCurrentAvgGradW As Double

        'Magic numbers
        Const C1 As Single = 1.0F - 0.8F
        Const C2 As Single = 0.8
        Const C3 As Single = 0.8
        Const C4 As Single = 0.01

        'Calculating running average of gradient of this weight vector
        fCurrentAvgGradW = C1 * fGradW + C3 * fAvgGradW


        ' Shifting Math.Sign's -1, 0 or 1 up by one gives cases 0, 1 and 2; case 1, a zero
        ' product, has no branch. Math.Sign throws ArithmeticException if the product is NaN.
        Select Case Math.Sign(fAvgGradW * fGradW) - (-1)
            Case 2
                fLearningRate = fLearningRate + C4
            Case 0
                fLearningRate = fLearningRate * C2
        End Select

        ' The average is replaced only after the sign test, which must compare against the
        ' previous average, not the one just computed.
        fAvgGradW = fCurrentAvgGradW
    End Sub


End Class
