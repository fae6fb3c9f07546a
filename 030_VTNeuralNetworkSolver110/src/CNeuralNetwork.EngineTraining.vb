' Trains and runs a feed-forward network with one or two hidden layers and a linear output, maps
' values to and from a network scale, and splits sample data into training, validation and
' generalization sets. RunNetwork does the forward pass and leaves each hidden activation in
' mafNet (and mafNet2 for a second layer); BatchTrain calls it once per row and reads those arrays
' to back-propagate that row's error. Every weight matrix keeps its bias in the extra last row or
' index, which is why update loops run one past the neuron count. The arrays ending in _1 and _2
' hold the weights from the two previous batches for the momentum term. PartitionDataSet also
' writes each row's assignment to the Use column of a database table.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports VelnoMex.modMathUtils
Imports VelnoMex.modMiningUtils
Imports ZenveLor.modOTError
Imports ZenveLor.modLocalize
Imports VelnoMex.modEnums
Imports VelnoMex.modOTDBFN

Imports Microsoft.VisualBasic.ControlChars
Imports VelnoMex.modFileIO
Imports ZenveLor.modBase
Imports ZenveLor
Imports ZenveLor.modSettings
Imports VelnoMex

Imports System.IO
Imports System.IO.Directory
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.FileIO
Imports VB = Microsoft.VisualBasic

Partial Public Class CNeuralNetwork
    Implements System.Runtime.Serialization.ISerializable

    '******************************
    '* Neural Net Solver Members

    '
    '


#Region "OTEngine Training"

    ''' <summary>
    ''' Performs one full-batch update. For each row it runs the network, takes target minus output
    ''' as the error and back-propagates it into summed deltas. Only after all rows does it change
    ''' any weight, by each sum divided by the row count and scaled by that weight's own learning
    ''' rate. afData needs one row per afTarget entry and at least mnNumInputs columns, abOutlier
    ''' must cover the same rows, and at least one row is expected because the sums are divided by
    ''' the row count.
    ''' </summary>
    Public Sub BatchTrain(ByVal afData(,) As Single, ByVal afTarget() As Single, ByVal abOutlier() As Boolean)
        Dim sNativeInfo As String = ""

        Try
            ' Per-row deltas for the first and second hidden layers: the layer's transfer-function
            ' derivative times the weighted error that reaches it, overwritten on every row.
            Dim adWhoAvgGrad1() As Double
            Dim adWhoAvgGrad2() As Double

            Dim anormal(,) As Double
            Dim anormal2() As Double
            Dim anormal3(,) As Double

            Dim asBatchIn() As Single
            Dim nDiff As Double
            Dim dHighBE As Double
            Dim dLowBE As Double
            Dim bClone As Boolean
            '****************************************

            '***************************
            '* Get the batch rows and
            '* networks error
            '***************************
            ReDim asBatchIn(mnNumInputs - 1)
            ReDim adWhoAvgGrad1(mnNumHiddenNeurons - 1)
            ' anormal mirrors mafWih, with row mnNumInputs holding the bias; anormal2 mirrors the
            ' output weights, with its last index for the bias; anormal3 mirrors mafWhh, with row
            ' mnNumHiddenNeurons for the bias. All three keep summing across every row of the
            ' batch.
            ReDim anormal(mnNumInputs, mnNumHiddenNeurons - 1)
            ReDim anormal2(mnNumHiddenNeurons)

            Dim nBatchSamples As Integer = afTarget.Length
            Dim nSamp As Integer
            Dim nInp As Integer

            ' Computes dHighBE and dLowBE before the loop, because they are the bounds used later
            ' to clamp the error on rows flagged as outliers.
            CalculateExtremeErrors(afData, afTarget, nBatchSamples, dHighBE, dLowBE)

            ' With two hidden layers the output weights connect to the second layer, so anormal2
            ' is sized again to mnNumHiddenNeuronsTwo + 1 entries and the size set above is
            ' discarded.
            If mbExtraLayer Then
                ReDim anormal3(mnNumHiddenNeurons, mnNumHiddenNeuronsTwo - 1)
                ReDim anormal2(mnNumHiddenNeuronsTwo)
                ReDim adWhoAvgGrad2(mnNumHiddenNeuronsTwo - 1)
            End If

            For nCurRow As Integer = 0 To nBatchSamples - 1

                ' Collect batch
                Dim fTarget As Single = afTarget(nCurRow)
                ' Copies the row into a reused buffer, because RunNetwork and the input-weight
                ' deltas take one input vector at a time.
                For nInp = 0 To mnNumInputs - 1
                    asBatchIn(nInp) = afData(nCurRow, nInp)
                Next nInp

                ' Run Network and get output
                nDiff = fTarget - RunNetwork(asBatchIn)

                ' Cut off network error if outlier found
                If abOutlier(nCurRow) Then
                    ' Clamps only outlier rows. For example, with dHighBE = 2 an error of 5 counts
                    ' as 2, so a single extreme row cannot dominate the batch sums.
                    If nDiff > dHighBE Then nDiff = dHighBE
                    If nDiff < dLowBE Then nDiff = dLowBE
                End If

                ' mafNet and mafNet2 now hold this row's activations from the RunNetwork call
                ' above. The gradients below depend on that, so the forward pass must stay before
                ' them.
                If mbExtraLayer Then ' Begin with extra layer:

                    'Train "Who" Weights
                    For nSamp = 0 To mnNumHiddenNeuronsTwo - 1
                        ' Calculate delta rule gradient
                        Select Case mnTransferFunction
                            Case enuTransferFunction.enuHyperbolicTangent
                                ' Tanh derivative is 1 - y², sigmoid is y(1 - y). For example, a
                                ' sigmoid output of 0.8 gives 0.16, and with an output weight of
                                ' 0.5 and an error of 1 the delta is 0.08.
                                adWhoAvgGrad2(nSamp) = CSng((1 - mafNet2(nSamp) ^ 2) * (mafWho(nSamp) * nDiff))
                            Case enuTransferFunction.enuSigmoid
                                adWhoAvgGrad2(nSamp) = mafNet2(nSamp) * (1 - mafNet2(nSamp)) * (mafWho(nSamp) * nDiff)
                        End Select
                    Next nSamp

                    'Start calc of adagrad delta_W_H:
                    For nSamp = 0 To mnNumHiddenNeurons - 1
                        ' Reset first because this delta sums contributions over every
                        ' second-layer neuron.
                        adWhoAvgGrad1(nSamp) = 0
                        For nNeuInp = 0 To mnNumHiddenNeuronsTwo - 1
                            Select Case mnTransferFunction
                                Case enuTransferFunction.enuHyperbolicTangent
                                    ' Each first-layer neuron gets the second-layer deltas
                                    ' weighted by the mafWhh connections it feeds, times its own
                                    ' derivative.
                                    adWhoAvgGrad1(nSamp) = CSng(adWhoAvgGrad1(nSamp) + (1 - mafNet(nSamp) ^ 2) * (mafWhh(nSamp, nNeuInp) * adWhoAvgGrad2(nNeuInp)))
                                Case enuTransferFunction.enuSigmoid
                                    adWhoAvgGrad1(nSamp) += mafNet(nSamp) * (1 - mafNet(nSamp)) * (mafWhh(nSamp, nNeuInp) * adWhoAvgGrad2(nNeuInp))
                            End Select
                        Next
                    Next

                    ' Accrue gradients for next batch if appropriate
                    ' Delta Who (output) for extra neuron:
                    anormal2(mnNumHiddenNeuronsTwo) += nDiff
                    ' The output is linear, so output-weight sums use the raw error times the
                    ' second-layer activation, with no derivative. The bias row of anormal3 takes
                    ' the delta alone, and both Whh terms are divided by mnNumHiddenNeuronsTwo.
                    For nSamp = 0 To mnNumHiddenNeuronsTwo - 1
                        ' Delta Who (1st Hidden Layer):
                        anormal3(mnNumHiddenNeurons, nSamp) += adWhoAvgGrad2(nSamp) * 1 / mnNumHiddenNeuronsTwo
                        ' Delta Who (output):
                        anormal2(nSamp) += nDiff * mafNet2(nSamp)
                        ' Delta Whh (between 1st hidden layer & 2nd hd l.):
                        ' As with Who (hidden) vars, adagrads to be added later
                        For nSamp2 = 0 To mnNumHiddenNeurons - 1
                            ' Delta times the feeding first-layer activation, scaled down by the
                            ' second-layer size.
                            anormal3(nSamp2, nSamp) += adWhoAvgGrad2(nSamp) * mafNet(nSamp2) / mnNumHiddenNeuronsTwo
                        Next
                    Next

                    ' Delta Whi (Input to (1st) Hd L):
                    For nSamp = 0 To mnNumHiddenNeurons - 1
                        'Delta Whi (input to hd l ) 
                        anormal(mnNumInputs, nSamp) += adWhoAvgGrad1(nSamp) * 1 / mnNumHiddenNeurons
                        'Start calc of adagrad delta_W_Ih:
                        For nInp = 0 To mnNumInputs - 1
                            ' Input-weight term is the neuron's delta times the raw input, divided
                            ' by the first-layer size. The bias row above takes the delta alone
                            ' with the same divisor.
                            anormal(nInp, nSamp) += (adWhoAvgGrad1(nSamp) * asBatchIn(nInp)) / mnNumHiddenNeurons
                        Next
                    Next ' For nSamp = 0 To nNumNeurons - 1
                Else ' No extra layer hidden weights update:
                    'Start calc of adagrad delta_W_H:
                    For nSamp = 0 To mnNumHiddenNeurons - 1
                        ' Single hidden layer: the delta is the derivative times that neuron's
                        ' output weight times the error.
                        Select Case mnTransferFunction
                            Case enuTransferFunction.enuHyperbolicTangent
                                adWhoAvgGrad1(nSamp) = CSng((1 - mafNet(nSamp) ^ 2) * mafWho(nSamp) * nDiff)
                            Case enuTransferFunction.enuSigmoid
                                adWhoAvgGrad1(nSamp) = mafNet(nSamp) * (1 - mafNet(nSamp)) * mafWho(nSamp) * nDiff
                        End Select
                    Next

                    'Start calc of adagrad delta_W_H0 (Bias node):
                    anormal2(mnNumHiddenNeurons) += nDiff

                    'Start calc of adagrad delta_W_H & _Ih:
                    For nSamp = 0 To mnNumHiddenNeurons - 1
                        ' Bias and input-weight sums use the same 1 / mnNumHiddenNeurons scaling
                        ' as in the two-layer branch.
                        anormal(mnNumInputs, nSamp) += adWhoAvgGrad1(nSamp) * 1 / mnNumHiddenNeurons
                        ' Output is linear, so the output-weight sum is the error times the hidden
                        ' activation.
                        anormal2(nSamp) += nDiff * mafNet(nSamp)
                        For nInp = 0 To mnNumInputs - 1
                            anormal(nInp, nSamp) += (adWhoAvgGrad1(nSamp) * asBatchIn(nInp)) / mnNumHiddenNeurons
                        Next
                    Next
                End If ' Extra layer or not
            Next 'For nCurRow = 0 To nBatchSamples - 1

            ' Replace current weights with momentum if applicable:
            ' (Unless new net)
            ' Update mulwho1 & mulwho2 (copy 1 to 2) if applicable:
            If Not mafWho_1 Is Nothing AndAlso mfMomentum > 0 Then
                ' Momentum needs the weights from two earlier batches. mafWho_1 is Nothing before
                ' the first update, so the first batch never gets a momentum term, and with
                ' mfMomentum = 0 the history is kept but not applied.
                bClone = True
            Else
                bClone = False
            End If

            ' Shifts the history: _2 takes the previous _1 and _1 takes the weights before this
            ' update. The momentum step is then mfMomentum times the last batch's change; for
            ' example, 0.5 × (1.2 - 1.0) adds 0.1.
            If bClone Then mafWho_2 = CType(mafWho_1.Clone(), Double())
            mafWho_1 = CType(mafWho.Clone(), Double())

            ' The output layer is fed by the second hidden layer when it exists, otherwise by the
            ' first.
            Dim nNumHiddenNeurons As Integer = IIf(mbExtraLayer, mnNumHiddenNeuronsTwo, mnNumHiddenNeurons)

            ' Update mulwho (input)
            For nSamp = 0 To nNumHiddenNeurons
                ' The inclusive bound reaches the bias index. For example, a rate of 0.1 and a sum
                ' of 5 over 10 rows adds 0.05. With adaptive rates on, AdaptLearningRate gets the
                ' raw sum, the running average and the rate for that same weight.
                mafWho(nSamp) += mafLRateho(nSamp) * anormal2(nSamp) / nBatchSamples
                ' Update actual with momentum:
                If bClone Then mafWho(nSamp) += mfMomentum * (mafWho_1(nSamp) - mafWho_2(nSamp))

                ' Adapt
                If mbAdaptive Then AdaptLearningRate(anormal2(nSamp), mafAvgGradWho(nSamp), mafLRateho(nSamp))
            Next

            ' mafWhh exists only with two hidden layers. Its loop also runs to mnNumHiddenNeurons
            ' inclusive so that the bias row is updated.
            If mbExtraLayer Then
                ' Update mulwhh1 & mulwhh2 (copy 1 to 2) if applicable
                If bClone Then mafWhh_2 = CType(mafWhh_1.Clone(), Double(,))
                mafWhh_1 = CType(mafWhh.Clone(), Double(,))

                ' Update mulwhh (midden)
                For nSamp = 0 To mnNumHiddenNeurons
                    For nNeu = 0 To mnNumHiddenNeuronsTwo - 1
                        ' Same averaged step, momentum and adaptation as the output weights,
                        ' applied to each first-to-second-layer weight.
                        mafWhh(nSamp, nNeu) += mafLRatehh(nSamp, nNeu) * anormal3(nSamp, nNeu) / nBatchSamples
                        ' Update actual with momentum:
                        If bClone Then mafWhh(nSamp, nNeu) += mfMomentum * (mafWhh_1(nSamp, nNeu) - mafWhh_2(nSamp, nNeu))

                        ' Adapt...
                        If mbAdaptive Then AdaptLearningRate(anormal3(nSamp, nNeu), mafAvgGradWhh(nSamp, nNeu), mafLRatehh(nSamp, nNeu))
                    Next
                Next
            End If

            ' Update mulwih1 & mulwih2 (copy 1 to 2)
            If bClone Then mafWih_2 = CType(mafWih_1.Clone(), Double(,))
            ' Input weights follow the same history shift before their update; the loop runs to
            ' mnNumInputs inclusive to reach the bias row.
            mafWih_1 = CType(mafWih.Clone(), Double(,))

            ' Update mulwih (input)
            For nSamp = 0 To mnNumInputs
                For nNeuInp = 0 To mnNumHiddenNeurons - 1
                    mafWih(nSamp, nNeuInp) += mafLRateih(nSamp, nNeuInp) * anormal(nSamp, nNeuInp) / nBatchSamples
                    ' Update actual with momentum:
                    If bClone Then mafWih(nSamp, nNeuInp) += mfMomentum * (mafWih_1(nSamp, nNeuInp) - mafWih_2(nSamp, nNeuInp))

                    ' Adapt...
                    If mbAdaptive Then AdaptLearningRate(anormal(nSamp, nNeuInp), mafAvgGradWih(nSamp, nNeuInp), mafLRateih(nSamp, nNeuInp))
                Next
            Next

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' An exception accepted by FilterNativeException is logged and not rethrown, so the
            ' weights may be left partly updated.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Forward pass: each hidden layer takes its bias plus the weighted sum of the layer before,
    ''' passed through Activation. The result is the output bias plus the weighted sum of the last
    ''' hidden layer, with no activation. It also leaves the activations in mafNet and mafNet2 for
    ''' BatchTrain to read.
    ''' </summary>
    Public Function RunNetwork(ByVal afInputs() As Single) As Double
        Dim sNativeInfo As String = ""

        Dim nInp As Integer
        Dim nNeu As Integer
        Dim nNeuInp As Integer

        Try
            ' If the grid or either weight matrix is missing, no value is assigned and the
            ' function returns 0. Plain And evaluates all three tests.
            If Not mafGrid Is Nothing And _
               Not mafWih Is Nothing And _
               Not mafWho Is Nothing Then

                ' Input weights & inputs
                For nNeu = 0 To mnNumHiddenNeurons - 1
                    ' Starts from the bias, stored at row mnNumInputs.
                    mafNet(nNeu) = mafWih(mnNumInputs, nNeu)
                    For nInp = 0 To mnNumInputs - 1
                        mafNet(nNeu) += (mafWih(nInp, nNeu) * afInputs(nInp))
                    Next
                    mafNet(nNeu) = Activation(mafNet(nNeu))
                Next

                If mbExtraLayer Then ' Training with neural net with two hidden layers
                    For nNeu = 0 To mnNumHiddenNeuronsTwo - 1
                        ' Second-layer bias sits at row mnNumHiddenNeurons of mafWhh.
                        mafNet2(nNeu) = mafWhh(mnNumHiddenNeurons, nNeu)
                        For nNeuInp = 0 To mnNumHiddenNeurons - 1
                            mafNet2(nNeu) += (mafWhh(nNeuInp, nNeu) * mafNet(nNeuInp))
                        Next

                        mafNet2(nNeu) = Activation(mafNet2(nNeu)) ' Activate
                    Next

                    ' Calculate NN output:
                    RunNetwork = mafWho(mnNumHiddenNeuronsTwo)
                    ' Output bias is at index mnNumHiddenNeuronsTwo, one past the last
                    ' second-layer weight.
                    For nNeu = 0 To mnNumHiddenNeuronsTwo - 1
                        RunNetwork += mafNet2(nNeu) * mafWho(nNeu)
                    Next

                Else ' No two hidden layers
                    ' Calculate NN output:
                    RunNetwork = mafWho(mnNumHiddenNeurons)
                    ' Output bias is at index mnNumHiddenNeurons for the single-layer network.
                    For nNeu = 0 To mnNumHiddenNeurons - 1
                        RunNetwork += mafNet(nNeu) * mafWho(nNeu)
                    Next
                End If

                ' Success!
                Exit Function
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Applies the transfer function chosen by mnTransferFunction. Any other setting leaves the
    ''' result at 0.
    ''' </summary>
    Private Function Activation(ByVal dValue As Double) As Double

        ' Exp of a large argument overflows to infinity, which would make the tanh ratio
        ' Infinity/Infinity. Clamping to ±100 keeps it finite, and at that size both functions are
        ' already essentially at their limits.
        dValue = System.Math.Min(dValue, 100)
        dValue = System.Math.Max(dValue, -100)

        Select Case mnTransferFunction
            Case enuTransferFunction.enuHyperbolicTangent
                ' Tanh computed from its exponential definition; the result lies in -1 to 1, while
                ' the sigmoid below lies in 0 to 1.
                Activation = (System.Math.Exp(dValue) - System.Math.Exp(-dValue)) / (System.Math.Exp(dValue) + System.Math.Exp(-dValue))
            Case enuTransferFunction.enuSigmoid
                Activation = 1 / (1 + System.Math.Exp(dValue * -1))
        End Select
    End Function

    ''' <summary>
    ''' Maps a value into network scale for input nInp, using the method in mnRescaleMethod.
    ''' InvRescale undoes this mapping.
    ''' </summary>
    Public Function Rescale(ByVal fValue As Double, ByVal nInp As Integer) As Single
        Dim sNativeInfo As String = ""

        Try
            ' Without a grid no value is assigned, so 0 is returned.
            If mafGrid Is Nothing Then Exit Function

            ' Inputs whose mabPerf flag is off pass through unchanged.
            If mabPerf(nInp) Then
                Select Case mnRescaleMethod
                    Case enuRescaleMethod.enuNone
                        Rescale = fValue
                    Case enuRescaleMethod.enuLinear
                        ' Bounds are the grid values at index mnSamplesOutOfRange and at the
                        ' mirrored index GRID_POINTS - mnSamplesOutOfRange, so raising
                        ' mnSamplesOutOfRange moves both inward.
                        Dim dMax As Double = mafGrid(nInp, mnSamplesOutOfRange)
                        Dim dMin As Double = mafGrid(nInp, (GRID_POINTS - mnSamplesOutOfRange))
                        If dMin = dMax Then
                            Rescale = fValue
                        Else
                            ' The bound named dMax maps to 0 and dMin maps to 1. For example, with
                            ' dMax = 10 and dMin = 30, a value of 20 becomes 0.5, and values
                            ' beyond the bounds fall outside 0 to 1.
                            Rescale = ((fValue - dMax) / (dMin - dMax))
                        End If
                    Case enuRescaleMethod.enuZScore
                        ' A zero deviation would divide by zero, so the value is returned
                        ' unchanged.
                        If matVariableStats(nInp).dStandardDeviation = 0# Then
                            Rescale = fValue
                        Else
                            Rescale = (fValue - matVariableStats(nInp).dAverage) / matVariableStats(nInp).dStandardDeviation
                        End If
                End Select
            Else
                Rescale = fValue
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Inverse of Rescale, using the same bounds, statistics and pass-through cases, so that
    ''' network outputs can be read in the original units.
    ''' </summary>
    Public Function InvRescale(ByVal fValue As Double, ByVal nInp As Integer) As Single
        Dim sNativeInfo As String = ""

        Try
            ' Without a grid no value is assigned, so 0 is returned.
            If mafGrid Is Nothing Then Exit Function

            If mabPerf(nInp) Then
                Select Case mnRescaleMethod
                    Case enuRescaleMethod.enuNone
                        InvRescale = fValue
                    Case enuRescaleMethod.enuLinear
                        Dim dMax As Double = mafGrid(nInp, mnSamplesOutOfRange)
                        Dim dMin As Double = mafGrid(nInp, (GRID_POINTS - mnSamplesOutOfRange))
                        If dMin = dMax Then
                            InvRescale = fValue
                        Else
                            ' Continuing the example above, 10 + (30 - 10) × 0.5 gives back 20.
                            InvRescale = (dMax + ((dMin - dMax) * fValue))
                        End If
                    Case enuRescaleMethod.enuZScore
                        If matVariableStats(nInp).dStandardDeviation = 0# Then
                            InvRescale = fValue
                        Else
                            ' Z-score undone as value × deviation + average; a zero deviation
                            ' passes the value through, as in Rescale.
                            InvRescale = (fValue * matVariableStats(nInp).dStandardDeviation) + matVariableStats(nInp).dAverage
                        End If
                End Select
            Else
                InvRescale = fValue
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Tells whether fValue lies between the grid values at index nBound and at GRID_POINTS -
    ''' nBound, inclusive. A larger nBound gives a narrower range.
    ''' </summary>
    Public Function IsWithinRange(ByVal fValue As Double, ByVal nInp As Integer, ByVal nBound As Integer) As Boolean
        Dim sNativeInfo As String = ""
        Dim dMax As Double
        Dim dMin As Double

        Try
            ' Returns False without a grid, and True for inputs whose mabPerf flag is off, since
            ' those are never range-checked.
            If mafGrid Is Nothing Then
                Return False
            End If

            If Not mabPerf(nInp) Then
                Return True
            End If

            dMax = mafGrid(nInp, nBound)
            dMin = mafGrid(nInp, (GRID_POINTS - nBound))

            ' Plain And evaluates both comparisons; both ends are inclusive.
            Return ((fValue >= dMax) And (fValue <= dMin))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

#End Region ' OTEngine Training

#Region "Get Datafile"

    ''' <summary>
    ''' Splits the rows into validation, generalization and training arrays by drawing rows at
    ''' random without repeats. Each drawn row's set code goes into the Use column for its Rec value
    ''' in the long or short table for sUniqueID. Returns the training row count, and a memory
    ''' shortage is shown to the user and then rethrown.
    ''' </summary>
    Public Function PartitionDataSet(ByVal afDataSetIn(,) As Single, ByVal afTargetIn() As Single, _
                                     ByVal anRec() As Integer, _
                                     ByVal asSymbol() As String, ByVal adDates() As Date, _
                                     ByRef afDataSetTraining(,) As Single, ByRef afTargetTraining() As Single, _
                                     ByRef afDataSetValidation(,) As Single, ByRef afTargetValidation() As Single, _
                                     ByRef afDataSetGeneralization(,) As Single, ByRef afTargetGeneralization() As Single, _
                                     ByVal nSize As Integer, ByVal nNumSamples As Integer, _
                                     ByVal sUniqueID As String, ByVal bLong As Boolean, _
                                     ByVal sSymbol As String, ByVal dStartDate As Date, ByVal dEndDate As Date, _
                                     ByVal nIndividual As Integer) As Integer
        Dim sNativeInfo As String = ""
        Dim oDst As CADOConnection = Nothing

        Try
            Dim abRetVal() As Boolean

            Dim nRow As Integer
            Dim nCol As Integer
            Dim nRowData As Integer
            Dim nInternalValidationSamples As Integer
            Dim nInternalGeneralizationSamples As Integer

            ' Opens the Jet OLE DB database at msPath with sharing left open; it must stay open
            ' for the per-row updates below.
            oDst = New CADOConnection( _
                 "Provider=""Microsoft.Jet.OLEDB.4.0"";" & _
                 "Jet OLEDB:Engine Type=5;" & _
                 "Jet OLEDB:Compact Without Replica Repair=False;" & _
                 "Jet OLEDB:Create System Database=False;" & _
                 "Jet OLEDB:Database Locking Mode=1;" & _
                 "Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                 "Jet OLEDB:Encrypt Database=False;" & _
                 "Jet OLEDB:Global Bulk Transactions=1;" & _
                 "Jet OLEDB:Global Partial Bulk Ops=2;" & _
                 "Jet OLEDB:Registry Path=;" & _
                 "Jet OLEDB:SFP=False;" & _
                 "Jet OLEDB:System database=;" & _
                 "Extended Properties=;" & _
                 "Mode=Share Deny None;" & _
                 "Persist Security Info=False;" & _
                 "Data Source=" & msPath)

            oDst.Open()

            '---------------------------------------------------
            ' Fill "Use" column with 0 to indicate "not used".
            '---------------------------------------------------
            Dim sTableName As String = sUniqueID & CStr(IIf(bLong, LONG_DATA_TABLE, SHORT_DATA_TABLE))
            ' The same criteria string is used for the reset and for the mark-all update, so both
            ' touch the same rows.
            Dim sCriteria As String = AddWhereStatement(sSymbol, dStartDate, dEndDate, 0, True)

            ' Marks every matching row as unused, so each row's Use value afterwards comes from
            ' this call alone.
            oDst.ExecuteNonQuery("UPDATE [" & sTableName & "] SET [Use] = 0" & sCriteria)

            nInternalValidationSamples = 0
            nInternalGeneralizationSamples = 0

            ' Do not need to set aside validation or generalization samples from the training dataset.
            If Not mbValidation AndAlso Not mbGeneralization AndAlso nSize < nNumSamples * 1.05 Then
                ' When no split is requested and nSize is under 105% of nNumSamples (for example
                ' under 1050 for 1000), all rows go to training as copies and are marked Use = 1.
                afDataSetTraining = CType(afDataSetIn.Clone(), Single(,))
                afTargetTraining = CType(afTargetIn.Clone(), Single())
                ' Need to flag those observations as used in the Training set
                oDst.ExecuteNonQuery("UPDATE [" & sTableName & "] SET [Use] = 1" & sCriteria)
                oDst.Close()
                oDst.Dispose()
                oDst = Nothing
                ' Returns here, and the Finally block skips disposal because oDst is already
                ' Nothing.
                Return nSize
            End If

            ' Catches only memory shortages; other exceptions reach the outer handler.
            Try

                ' The split percentages apply to the rows actually supplied, not to the count the
                ' caller asked for.
                nNumSamples = nSize

                ' Get the data:
                '    Get observations:
                ReDim abRetVal(nSize - 1)

                '--------------------------------------------------------
                ' Determine the number of validation, if applicable
                '--------------------------------------------------------
                If mbValidation AndAlso Not mbDataMining Then
                    ' CType rounds to the nearest integer, so 10% of 1005 rows gives 100 (100.5
                    ' rounds to even). Data-mining mode skips both held-out sets even when they
                    ' are enabled, and the ByRef arrays for a skipped set are left as passed.
                    nInternalValidationSamples = CType(nNumSamples * mfValidationSamples / 100, Integer)

                    ReDim afTargetValidation(nInternalValidationSamples - 1)
                    ReDim afDataSetValidation(nInternalValidationSamples - 1, mnNumInputs - 1)
                End If

                '--------------------------------------------------------
                ' Determine the number of generalization, if applicable
                '--------------------------------------------------------
                If mbGeneralization AndAlso Not mbDataMining Then
                    nInternalGeneralizationSamples = CType(nNumSamples * mfGeneralizationSamples / 100, Integer)

                    ReDim afTargetGeneralization(nInternalGeneralizationSamples - 1)
                    ReDim afDataSetGeneralization(nInternalGeneralizationSamples - 1, mnNumInputs - 1)
                End If

                ' At this point, also know the number of training samples
                ' Compute number of training rows & resize training set:
                ReDim afTargetTraining(nNumSamples - nInternalValidationSamples - nInternalGeneralizationSamples - 1)
                ' The training set gets whatever remains. For example, 1000 rows with 100
                ' validation and 150 generalization leave 750.
                ReDim afDataSetTraining(nNumSamples - nInternalValidationSamples - nInternalGeneralizationSamples - 1, mnNumInputs - 1)

                ' Each pass places exactly one unused row, so after nNumSamples passes every row
                ' has been used once.
                For nCurRow As Integer = 0 To nNumSamples - 1
                    ' For cross validation and development samples, the index is the 
                    '     regular index with the validation and/or generalization "shift" added:
                    Do
                        Randomize()
                        ' Rnd returns values in [0, 1), so nRow falls between 0 and nSize - 1.
                        nRow = CType(Int(nSize * Rnd()), Integer)
                        ' Rejection sampling: draws repeat until an unused row turns up, so the
                        ' last few rows can take many draws.
                        If Not abRetVal(nRow) Then
                            ' The set is chosen by draw position, not by row: the first draws fill
                            ' validation, the next ones generalization and the rest training.
                            ' Because rows are drawn at random, each set is a random sample.
                            If nCurRow < nInternalValidationSamples Then ' Cross-validation:
                                For nCol = 0 To mnNumInputs - 1
                                    afDataSetValidation(nCurRow, nCol) = afDataSetIn(nRow, nCol)
                                Next
                                afTargetValidation(nCurRow) = afTargetIn(nRow)
                                nRowData = enuValGenPart.Validation

                            ElseIf nCurRow < (nInternalValidationSamples + nInternalGeneralizationSamples) Then ' Generalization:
                                ' Generalization and training indexes subtract the sizes of the
                                ' sets before them, so each array starts at 0.
                                For nCol = 0 To mnNumInputs - 1
                                    afDataSetGeneralization(nCurRow - nInternalValidationSamples, nCol) = afDataSetIn(nRow, nCol)
                                Next
                                afTargetGeneralization(nCurRow - nInternalValidationSamples) = afTargetIn(nRow)
                                nRowData = enuValGenPart.Generalization

                            Else
                                For nCol = 0 To mnNumInputs - 1
                                    afDataSetTraining(nCurRow - nInternalValidationSamples - nInternalGeneralizationSamples, nCol) = afDataSetIn(nRow, nCol)
                                Next
                                afTargetTraining(nCurRow - nInternalValidationSamples - nInternalGeneralizationSamples) = afTargetIn(nRow)
                                nRowData = enuValGenPart.Training
                            End If
                            ' Flag to indicate already-chosen observation:
                            oDst.ExecuteNonQuery("UPDATE [" & sTableName & "] SET [Use] = " & nRowData & " WHERE [Rec] = " & anRec(nRow))
                            ' Marked only after the row is placed and recorded, so it can never be
                            ' drawn again.
                            abRetVal(nRow) = True

                            Exit Do
                        End If
                    Loop

                    ' Update progress for caller:
                    If nCurRow Mod 250 = 0 Then RaiseEvent Message("", TL("%1%", Format(nCurRow / nNumSamples * 100, "#.00")))
                Next

                ' Final progress message after the loop, sent with GRID_POINTS as its value.
                RaiseEvent Message("", TL("%1%", Format(GRID_POINTS, "#.00")))

                ' Indicate training set size:
                oDst.Close()
                oDst.Dispose()
                oDst = Nothing

                ' Returns only the training row count; callers get the held-out sizes from their
                ' arrays.
                PartitionDataSet = (nNumSamples - nInternalValidationSamples - nInternalGeneralizationSamples)
            Catch ex As System.OutOfMemoryException
                ' This signals an OTError, rather than logging the error
                MsgBox(TL("Try collecting fewer data samples (use a smaller data collection period and/or symbol list)."), MsgBoxStyle.Exclamation, TL("Insufficient memory"))
                ' Shows the message, then wraps the error and throws it; the outer handler logs it
                ' only if FilterNativeException accepts it.
                Throw New CException(Err.Number, Err.Description, ex)
            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        Finally
            ' Paths that already disposed the connection set it to Nothing, so it is disposed once
            ' on every path.
            If oDst IsNot Nothing Then oDst.Dispose()
        End Try
    End Function

#End Region ' Get Datafile

End Class ' Neural Network
