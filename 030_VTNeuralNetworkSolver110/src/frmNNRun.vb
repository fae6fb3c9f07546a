' Runs neural-network training for long and short networks in a dialog and shows progress while it
' works. Run loops over individuals and dynamic date windows, and each pass follows the same
' steps: load (dynamic only), get samples, partition, build the grid, rescale, then hand off to
' RunNetwork. RunNetwork trains, saves and resets the network. The network raises Message, OTRun
' and BTRun events, which update the status bar and certainty curve using state that Run and
' PrepareControls set first (mbLong, mnNumLongs, mnNumShorts, the certainty arrays). The Stop,
' Reset and close paths interrupt training through Quit(True), and the Stop button's Enabled state
' decides whether the interrupted network is saved.
Imports System.Runtime.InteropServices
Imports ZenveLor.modMain
Imports ZenveLor.modLocalize
Imports ZenveLor.modFileIO
Imports ZenveLor.modOTError

Public Class frmNNRun
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Declared WithEvents, so each assignment in Run moves the Message, OTRun and BTRun handlers
    ''' to the newly assigned network. It is set to Nothing only after training ends, which lets
    ''' FormClosed skip a second Quit.
    ''' </summary>
    Private WithEvents moNeuralNet As CNeuralNetwork
    Private WithEvents ctlFitnessCurve1 As New VelnoMex.ctlCurvePlot
    Private mbQuit As Boolean
    ''' <summary>
    ''' Best epoch returned by the last PerformBatchTrain. BTRun uses it as the long-curve length
    ''' while a short network trains.
    ''' </summary>
    Private mnLastIter As Integer
    ''' <summary>
    ''' Per-epoch training certainty for each side, indexed by epoch number. PrepareControls sizes
    ''' it as Epochs + 1 elements, and PerformBatchTrain fills it by reference.
    ''' </summary>
    Private mafCertaintyLong() As Single
    Private mafCertaintyShort() As Single
    ''' <summary>
    ''' Validation certainty for each side. When both validation fields are Nothing, BTRun draws a
    ''' single curve titled "Certainty" instead of separate training and validation curves.
    ''' </summary>
    Private mafCertaintyValLong() As Single
    Private mafCertaintyValShort() As Single
    ''' <summary>
    ''' Tells the event handlers which side is training. PrepareControls sets it before each network
    ''' starts.
    ''' </summary>
    Private mbLong As Boolean
    ''' <summary>
    ''' Sample counts returned by PartitionDataSet. OTRun shows them as the denominator in "Sample:
    ''' n of N".
    ''' </summary>
    Private mnNumLongs As Integer
    Private WithEvents ctlNNSettings1 As New ctlNNSettings
    Private mnNumShorts As Integer

    Protected Overrides Sub InitializeNSComponents()

        ' Both controls are created in code and sized through their placeholder labels on the
        ' designer surface.
        ctlFitnessCurve1.SetControlSize(lblctlFitnessCurve1)
        ctlNNSettings1.SetControlSize(lblctlNNSettings1)

    End Sub

    Protected Overrides Sub TranslateForm()

        Text = TL("Train NN")
        fraCertaintyResults.Text = TL("Certainty Results")
        cmdStopNN.Text = TL("&Stop")
        cmdOk.Text = TL("&OK")

    End Sub

    ''' <summary>
    ''' Interrupts training without saving. Quit(True) leaves cmdStopNN enabled, so the save
    ''' condition in RunNetwork is false when training returns with mbQuit set.
    ''' </summary>
    Private Sub cmdReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdReset.Click
        Dim sMsg As String
        Dim sQuestion As String

        sMsg = ""

        Try

            sQuestion = TL("Do you want to stop training and discard the current network?")
            If MsgBox(sQuestion, MsgBoxStyle.Critical Or MsgBoxStyle.YesNo, TL("Reset")) = MsgBoxResult.Yes Then

                sbMainStatus.Panels(0).Text = TL("Wait please...")
                sbMainStatus.Panels(1).Text = TL("")

                ' Only sends the request to stop. The training loop in Run sees the result through
                ' the return values and then closes the form itself.
                moNeuralNet.Quit(True)

            End If

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)

        End Try

    End Sub

    ''' <summary>
    ''' Interrupts training but keeps the result. Disabling cmdStopNN after Quit(True) is the signal
    ''' RunNetwork checks to still call SetCertainty and SaveNetwork.
    ''' </summary>
    Private Sub cmdStopNN_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdStopNN.Click
        Dim sMsg As String

        sMsg = ""

        Try

            If MsgBox(TL("The training process is not over.  Do you want to stop and save the current network?"), MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, TL("Stop Training")) = MsgBoxResult.Ok Then

                sbMainStatus.Panels(0).Text = TL("Wait please...")
                sbMainStatus.Panels(1).Text = TL("")

                moNeuralNet.Quit(True)
                ' Must stay after Quit. RunNetwork reads this flag after training returns, and it
                ' turns the button back on once the network is saved.
                cmdStopNN.Enabled = False

            End If

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)

        End Try

    End Sub

    ''' <summary>
    ''' Shows progress text from the network. Run also calls it directly, and an empty string leaves
    ''' that panel's current text unchanged.
    ''' </summary>
    Private Sub moNeuralNet_Message(ByVal sMessage1 As String, ByVal sMessage2 As String) Handles moNeuralNet.Message

        Dim sMsg As String

        sMsg = ""

        Try

            ' Exits when the status bar is no longer on a form, for example after cmdOk_Click or
            ' the end of Run has disposed it but events still arrive.
            If sbMainStatus.FindForm Is Nothing Then Exit Sub

            If sMessage1.Length > 0 Then
                sbMainStatus.Panels(0).Text = sMessage1
            End If
            If sMessage2.Length > 0 Then
                sbMainStatus.Panels(1).Text = sMessage2
            End If

            ' Repaints at once so the text appears while the training call is still busy.
            Refresh()

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)

        End Try

    End Sub

    ''' <summary>
    ''' Raised once per sample at the start of a training run, and shows a 1-based count against
    ''' mnNumLongs or mnNumShorts depending on mbLong.
    ''' </summary>
    Private Sub moNeuralNet_OTRun(ByVal nOTIteration As Integer) Handles moNeuralNet.OTRun

        Dim sMsg As String

        sMsg = ""
        Try

            If sbMainStatus.FindForm Is Nothing Then Exit Sub

            sbMainStatus.Panels(0).Text = TL("Initializing Network for " & CStr(IIf(mbLong, "Longs", "Shorts")) & " - Sample: " & CStr(nOTIteration + 1) & " of " & CStr(IIf(mbLong, mnNumLongs, mnNumShorts)))
            sbMainStatus.Panels(1).Text = TL("")

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)

        End Try


    End Sub


    ''' <summary>
    ''' Clock time of epoch 1, stored as separate parts. It is used only to estimate minutes per
    ''' epoch.
    ''' </summary>
    Private mdStartHour As Integer
    Private mdStartMin As Integer
    Private mdStartSec As Integer
    Private mdStartMS As Integer
    ''' <summary>
    ''' Estimated minutes per epoch, despite the name. It is measured once between epochs 1 and 2
    ''' and reused for every later estimate.
    ''' </summary>
    Private mfTicksPerEpoch As Single

    ''' <summary>
    ''' Runs after each batch epoch and updates the status text, redraws the certainty curve and
    ''' estimates the remaining time. afCertainty is indexed by epoch, so it needs at least
    ''' lCurrentRecord + 1 elements.
    ''' </summary>
    Private Sub moNeuralNet_BTRun(ByVal lCurrentRecord As Integer, ByVal afCertainty() As Single) Handles moNeuralNet.BTRun
        Dim sMsg As String
        Dim nMinRemaining As Integer
        Dim sTrainingCertaintyCurveTitle As String
        Dim sValidationCertaintyCurveTitle As String
        Dim afTmpCertaintyLong() As Single
        Dim afTmpCertaintyValLong() As Single

        sMsg = ""

        Try

            If sbMainStatus.FindForm Is Nothing Then Exit Sub

            ' Certainty values of zero or below are shown as 0.
            sbMainStatus.Panels(0).Text = TL("Training Network for " & CStr(IIf(mbLong, "Longs", "Shorts")) & " - Epoch: " & CStr(lCurrentRecord) & ". Certainty: " & CStr(IIf(afCertainty(lCurrentRecord) > 0, afCertainty(lCurrentRecord), 0)) & " %.")

            If lCurrentRecord = 1 Then
                mdStartHour = Date.Now.Hour
                mdStartMin = Date.Now.Minute
                mdStartSec = Date.Now.Second
                mdStartMS = Date.Now.Millisecond
            End If

            If lCurrentRecord = 2 Then
                ' Minutes between the epoch 1 and epoch 2 events. Example: a start at 10:59:30.000
                ' and a second epoch at 11:00:15.500 give 60 − 59 − 15/60 + 500/60000 ≈ 0.758.
                mfTicksPerEpoch = CSng(((Date.Now.Hour - mdStartHour) * 60) + (Date.Now.Minute - mdStartMin) + ((Date.Now.Second - mdStartSec) / 60) + ((Date.Now.Millisecond - mdStartMS) / 60000))
                ' Handles the midnight wrap. A start at 23:59:50 and a second epoch at 00:00:10
                ' give −1380 − 59 − 40/60 ≈ −1439.667, and adding 1440 leaves about 0.333 minutes.
                If mfTicksPerEpoch < 0 Then mfTicksPerEpoch += 1440
            End If

            ' The curve is not drawn at epoch 1, and no time estimate exists yet.
            If lCurrentRecord > 1 Then

                If mafCertaintyValLong Is Nothing AndAlso mafCertaintyValShort Is Nothing Then
                    sTrainingCertaintyCurveTitle = TL("Certainty")
                    sValidationCertaintyCurveTitle = ""
                Else
                    sTrainingCertaintyCurveTitle = TL("Training Certainty")
                    sValidationCertaintyCurveTitle = TL("Validation Certainty")
                End If
                ' ReDim Preserve on the local copies allocates new arrays holding only epochs
                ' 0..lCurrentRecord. The plot then draws just the epochs trained so far, and the
                ' full-length fields are left untouched.
                If mbLong Then
                    afTmpCertaintyLong = mafCertaintyLong
                    ReDim Preserve afTmpCertaintyLong(lCurrentRecord)
                    afTmpCertaintyValLong = mafCertaintyValLong
                    ReDim Preserve afTmpCertaintyValLong(lCurrentRecord)
                    ctlFitnessCurve1.Initialize((sTrainingCertaintyCurveTitle), (sValidationCertaintyCurveTitle), TL("Epochs"), 99, True, lCurrentRecord, Nothing, afTmpCertaintyValLong, afTmpCertaintyLong, 0, Nothing, Nothing, False)
                Else
                    ' While shorts train, the long series ends at mnLastIter, the best epoch of
                    ' the previous long run, and the short series is drawn up to the current
                    ' epoch.
                    ctlFitnessCurve1.Initialize((sTrainingCertaintyCurveTitle), (sValidationCertaintyCurveTitle), TL("Epochs"), 99, True, mnLastIter, Nothing, afTmpCertaintyValLong, afTmpCertaintyLong, lCurrentRecord, mafCertaintyValShort, mafCertaintyShort, False)
                End If
                ctlFitnessCurve1.Refresh()

                ' Epochs left times minutes per epoch. With 100 epochs, epoch 40 and 0.5 min/epoch
                ' this gives 30. CInt rounds the product to the nearest integer.
                nMinRemaining = CInt((moNeuralNet.Epochs - lCurrentRecord) * mfTicksPerEpoch)
                sbMainStatus.Panels(1).Text = TL(CStr(nMinRemaining) & " minute" & CStr(IIf(nMinRemaining <> 1, "s", "")) & " remaining.")

            End If

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)

        End Try

    End Sub

    ''' <summary>
    ''' Disposing the status bar first makes any late network events exit at their FindForm check.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        Dim sMsg As String

        sMsg = ""

        Try

            sbMainStatus.Dispose()
            Close()

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)

        End Try

    End Sub

    ''' <summary>
    ''' Stops a network that is still training when the window is closed by other means. Run clears
    ''' moNeuralNet before it closes the form, so a normal finish does not call Quit twice.
    ''' </summary>
    Private Sub frmNNRun_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Dim sMsg As String

        sMsg = ""

        Try

            If Not moNeuralNet Is Nothing Then
                moNeuralNet.Quit(True)
            End If

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)

        End Try

    End Sub

    ''' <summary>
    ''' Trains every requested network. The outer loop walks cluster individuals (one pass if
    ''' Cluster is off), and the inner loop walks the dynamic date windows (one pass if Dynamic is
    ''' off or atDynamicNN is Nothing). The long side uses oLongNN's settings to size both loops. At
    ''' the end the form closes itself.
    ''' </summary>
    Public Sub Run(ByVal sUniqueID As String, ByVal sSymbol As String, ByVal atDynamicNN() As CDynamicClusterNetwork, ByVal oLongNN As CNeuralNetwork, ByVal oShortNN As CNeuralNetwork, ByVal anLongInputTypes() As Integer, ByVal anShortInputTypes() As Integer, ByVal bCheckConvergence As Boolean)

        Dim sMsg As String
        Dim bRes As Boolean
        Dim dStartDate As Date
        Dim dEndDate As Date
        Dim nSampleLongs As Integer
        Dim nSampleShorts As Integer
        Dim afDataSet(,) As Single
        Dim afDataSetValidation(,) As Single
        Dim afDataSetGeneralization(,) As Single
        Dim afInputMask(,) As Single
        Dim afTarget() As Single
        Dim anUniqueID() As Integer
        Dim adCandleTime() As Date
        Dim afTargetValidation() As Single
        Dim afTargetGeneralization() As Single
        Dim afInputMaskValidation() As Single
        Dim asClusterID() As String
        Dim bLong As Boolean
        Dim bShort As Boolean
        Dim bLongPredLoaded As Boolean
        Dim bShortPredLoaded As Boolean

        sMsg = ""
        Try

            Dim i As Integer
            Dim j As Integer
            Dim nMaxCount As Integer = 1
            Dim nMaxIndivs As Integer = 1

            dEndDate = Today
            ' Default data range when no dynamic window applies: a fixed start and today. Once a
            ' dynamic window loads, its dates stay in these variables for later passes.
            dStartDate = New Date(621355968000000000L)

            If oLongNN.DataMining Then
                fraCertaintyResults.Visible = False
                ' In data-mining mode no certainty results are produced, so the frame is hidden
                ' and the form shrinks by the frame's height.
                Height = Height - fraCertaintyResults.Height
            End If
            ' The process queue stays paused for the whole run. The inner Finally resumes it even
            ' when training throws.
            goProcess.PauseQueue(True)
            bCheckConvergence = True
            Try
                goProcess.DoEvents(True)
                cmdStopNN.Enabled = True
                cmdReset.Enabled = True

                If oLongNN.Dynamic Then
                    If Not atDynamicNN Is Nothing Then
                        nMaxCount = atDynamicNN.Length
                    End If
                End If
                If oLongNN.Cluster Then
                    nMaxIndivs = oLongNN.NumIndividuals
                End If

                ' Gives moNeuralNet a value before the loops, so the Quit(False) after them has an
                ' object even when neither side matches its conditions.
                moNeuralNet = New CNeuralNetwork

                For i = 0 To nMaxIndivs - 1
                    For j = 0 To nMaxCount - 1
                        ' A long pass needs inputs and a TrainFor setting other than short-only.
                        ' The short side uses the mirror test below.
                        If Not oLongNN Is Nothing AndAlso oLongNN.Inputs > 0 AndAlso oLongNN.TrainFor <> CNeuralNetwork.enuTrainFor.enuShort Then

                            moNeuralNet = oLongNN

                            If moNeuralNet.Dynamic Then

                                If atDynamicNN Is Nothing Then
                                    ' Leaves only the inner window loop. The outer individual loop
                                    ' keeps going.
                                    Exit For
                                Else
                                    ' Training goes ahead only when LoadNetwork returns False, and
                                    ' only then do this window's collection dates replace the
                                    ' current range.
                                    bRes = Not moNeuralNet.LoadNetwork(True, sUniqueID, sSymbol, atDynamicNN(j).EndDataCollection, i, anLongInputTypes, bLong, bShort)

                                    If bRes Then
                                        dStartDate = atDynamicNN(j).StartDataCollection
                                        dEndDate = atDynamicNN(j).EndDataCollection
                                    End If
                                End If
                            Else
                                bRes = True
                            End If

                            If bRes Then

                                ' Must run before training, because it sets mbLong and allocates
                                ' the certainty array that the event handlers and
                                ' PerformBatchTrain index.
                                PrepareControls(oLongNN, oShortNN, True, i, sSymbol, dStartDate, dEndDate)

                                moNeuralNet_Message("Getting Data Samples for Long Network.", "")
                                nSampleLongs = moNeuralNet.GetDataSet(sUniqueID, moNeuralNet.Inputs, afDataSet, afTarget, anUniqueID, adCandleTime, asClusterID, True, sSymbol, dStartDate, dEndDate)
                                If nSampleLongs > 0 Then
                                    moNeuralNet.Longs = nSampleLongs
                                    moNeuralNet_Message("Partitioning Data Set for Long Network.", "")
                                    ' Splits the samples and fills the validation, generalization
                                    ' and mask arrays by reference. The count it returns replaces
                                    ' the raw sample count in Longs. The last argument is a
                                    ' 1-based individual number.
                                    mnNumLongs = moNeuralNet.PartitionDataSet(afDataSet, afTarget, anUniqueID, asClusterID, adCandleTime, afDataSetValidation, afTargetValidation, afDataSetGeneralization, afTargetGeneralization, afInputMask, afInputMaskValidation, nSampleLongs, moNeuralNet.MaxSamples, sUniqueID, True, sSymbol, dStartDate, dEndDate, i + 1)
                                    moNeuralNet.Longs = mnNumLongs

                                    ' A True result from CreateGrid is treated as a stop request
                                    ' and ends both loops.
                                    mbQuit = moNeuralNet.CreateGrid(afDataSetValidation, afTargetValidation, mnNumLongs, anLongInputTypes, sUniqueID, True, sSymbol, dStartDate, dEndDate, i)
                                    If mbQuit Then Exit For

                                    If Not moNeuralNet.DataMining Then
                                        moNeuralNet_Message("Rescaling Data Samples for Long Network.", "")
                                        moNeuralNet.RescaleDataSet(moNeuralNet.Inputs, afDataSetValidation, afTargetValidation, afDataSetGeneralization, afTargetGeneralization, afInputMask, afInputMaskValidation, mnNumLongs, anLongInputTypes, False)
                                        moNeuralNet_Message("Training Neural Network for Longs.", "")
                                    End If

                                    ' The arrays are passed by position, so RunNetwork's afDataSet
                                    ' and afTarget parameters receive the arrays named
                                    ' afDataSetValidation and afTargetValidation here. The others
                                    ' shift the same way.
                                    RunNetwork(sUniqueID, afDataSetValidation, afTargetValidation, afDataSetGeneralization, afTargetGeneralization, afInputMask, afInputMaskValidation, mafCertaintyLong, mafCertaintyValLong, True, sSymbol, dEndDate, i, bCheckConvergence)
                                End If
                                ' Releases the settings control after each pass, even when no
                                ' samples were found. The next PrepareControls call initializes it
                                ' again.
                                ctlNNSettings1.Terminate()
                            End If

                        End If

                        ' The mbQuit test stops the short network from starting after the long
                        ' pass was interrupted or CreateGrid asked to stop.
                        If Not oShortNN Is Nothing AndAlso oShortNN.Inputs > 0 AndAlso oShortNN.TrainFor <> CNeuralNetwork.enuTrainFor.enuLong AndAlso Not mbQuit Then
                            moNeuralNet = oShortNN

                            If moNeuralNet.Dynamic Then
                                If atDynamicNN Is Nothing Then
                                    Exit For
                                Else

                                    bRes = Not moNeuralNet.LoadNetwork(False, sUniqueID, sSymbol, atDynamicNN(j).EndDataCollection, i, anShortInputTypes, bLongPredLoaded, bShortPredLoaded)

                                    If bRes Then
                                        dStartDate = atDynamicNN(j).StartDataCollection
                                        dEndDate = atDynamicNN(j).EndDataCollection
                                    End If
                                End If
                            Else
                                bRes = True
                            End If

                            If bRes Then

                                PrepareControls(oLongNN, oShortNN, False, i, sSymbol, dStartDate, dEndDate)

                                moNeuralNet_Message("Getting Data Samples for Short Network.", "")

                                nSampleShorts = moNeuralNet.GetDataSet(sUniqueID, moNeuralNet.Inputs, afDataSet, afTarget, anUniqueID, adCandleTime, asClusterID, False, sSymbol, dStartDate, dEndDate)
                                If nSampleShorts > 0 Then
                                    moNeuralNet.Shorts = nSampleShorts
                                    moNeuralNet_Message("Partitioning Data Set for Short Network.", "")
                                    mnNumShorts = moNeuralNet.PartitionDataSet(afDataSet, afTarget, anUniqueID, asClusterID, adCandleTime, afDataSetValidation, afTargetValidation, afDataSetGeneralization, afTargetGeneralization, afInputMask, afInputMaskValidation, nSampleShorts, moNeuralNet.MaxSamples, sUniqueID, False, sSymbol, dStartDate, dEndDate, i + 1)
                                    moNeuralNet.Shorts = mnNumShorts

                                    mbQuit = moNeuralNet.CreateGrid(afDataSetValidation, afTargetValidation, mnNumShorts, anShortInputTypes, sUniqueID, False, sSymbol, dStartDate, dEndDate, i)
                                    If mbQuit Then Exit For

                                    If Not moNeuralNet.DataMining Then
                                        moNeuralNet_Message("Rescaling Data Samples for Short Network.", "")
                                        moNeuralNet.RescaleDataSet(moNeuralNet.Inputs, afDataSetValidation, afTargetValidation, afDataSetGeneralization, afTargetGeneralization, afInputMask, afInputMaskValidation, mnNumShorts, anShortInputTypes, False)
                                        moNeuralNet_Message("Training Neural Network for Shorts.", "")
                                    End If

                                    RunNetwork(sUniqueID, afDataSetValidation, afTargetValidation, afDataSetGeneralization, afTargetGeneralization, afInputMask, afInputMaskValidation, mafCertaintyShort, mafCertaintyValShort, False, sSymbol, dEndDate, i, bCheckConvergence)
                                End If
                                ctlNNSettings1.Terminate()
                            End If

                        End If
                        ' Both checks are needed, since Exit For leaves only the innermost loop.
                        If mbQuit Then Exit For
                    Next
                    If mbQuit Then Exit For
                Next

                ' Finishes with the network assigned last, which is the short one if it ran,
                ' otherwise the long one or the placeholder.
                moNeuralNet.Quit(False)

                cmdStopNN.Enabled = False
                cmdReset.Enabled = False
                ' The status bar is disposed and moNeuralNet is cleared before Close, so late
                ' events exit early and FormClosed does not stop the network again.
                sbMainStatus.Dispose()
                moNeuralNet = Nothing
                goProcess.DoEvents(True)

                Close()

            Finally
                goProcess.PauseQueue(False)
            End Try
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)

        End Try

    End Sub

    ''' <summary>
    ''' Sets up the form for one network: it records the side, resets the certainty array to Epochs
    ''' + 1 entries, reloads the settings control, and builds a caption with the symbol, the 1-based
    ''' individual (cluster only) and the window end date (dynamic only).
    ''' </summary>
    Private Sub PrepareControls(ByVal oLongNN As CNeuralNetwork, ByVal oShortNN As CNeuralNetwork, ByVal bLong As Boolean, ByVal nIndividual As Integer, ByVal sSymbol As String, ByVal dStartDate As Date, ByVal dEndDate As Date)
        Dim sSuffix As String

        mbLong = bLong
        ctlNNSettings1.Initialize(oLongNN, oShortNN, bLong, False, False, Nothing)
        ctlNNSettings1.Refresh()

        If bLong Then
            ReDim mafCertaintyLong(moNeuralNet.Epochs)
        Else
            ReDim mafCertaintyShort(moNeuralNet.Epochs)
        End If

        If Not sSymbol Is Nothing AndAlso sSymbol <> String.Empty Then
            sSuffix = TL(" - Symbol: " & sSymbol)
        End If
        If moNeuralNet.Cluster Then
            sSuffix = TL(sSuffix & " - Individual: " & CStr(nIndividual + 1))
        End If
        If moNeuralNet.Dynamic Then
            sSuffix = TL(sSuffix & " - End Date: " & CStr(dEndDate))
        End If
        Text = TL("Train NN" & sSuffix)
    End Sub

    ''' <summary>
    ''' Trains, saves and resets moNeuralNet. afCertainty and afCertaintyVal are ByRef, so the
    ''' form's certainty fields receive what PerformBatchTrain writes. In data-mining mode both
    ''' training steps are skipped, nBestEpoch stays 0, and the save condition uses the mbQuit left
    ''' from earlier.
    ''' </summary>
    Private Sub RunNetwork(ByVal sUniqueID As String, ByVal afDataSet(,) As Single, ByVal afTarget() As Single, ByVal afDataSetValidation(,) As Single, ByVal afTargetValidation() As Single, ByVal afDataSetGeneralization(,) As Single, ByVal afTargetGeneralization() As Single, ByRef afCertainty() As Single, ByRef afCertaintyVal() As Single, ByVal bLong As Boolean, ByVal sSymbol As String, ByVal dEndDate As Date, ByVal nIndividual As Integer, ByVal bCheckConvergence As Boolean)

        Dim afFitness() As Single
        Dim fLearningRate As Single
        Dim nBestEpoch As Integer

        If Not moNeuralNet.DataMining Then
            moNeuralNet.InitializeNetwork()
            ' Keeps the configured rate, or 0.05 when it is 0, to restore after the online pass.
            fLearningRate = CSng(IIf(moNeuralNet.LearningRate <> 0, moNeuralNet.LearningRate, 0.05))

            mbQuit = False
            ' The online pass always runs at a fixed rate of 0.01, and the batch pass then uses
            ' the saved rate.
            moNeuralNet.LearningRate = 0.01
            mbQuit = moNeuralNet.PerformOnlineTrain(afDataSet, afTarget)
            If Not mbQuit Then
                moNeuralNet.LearningRate = fLearningRate
                If moNeuralNet.Generalization Then
                    ' afFitness holds one entry per epoch (0..Epochs) and is allocated only when
                    ' Generalization is on. Otherwise it is passed as Nothing.
                    ReDim afFitness(moNeuralNet.Epochs)
                End If
                mbQuit = moNeuralNet.PerformBatchTrain(afDataSet, afTarget, afDataSetValidation, afTargetValidation, afDataSetGeneralization, afTargetGeneralization, afCertainty, afCertaintyVal, afFitness, nBestEpoch, bCheckConvergence, bLong, sUniqueID, sSymbol, dEndDate, nIndividual)
                mnLastIter = nBestEpoch
            End If
        End If

        ' Saves after a normal finish. After an interruption it saves only if cmdStopNN is
        ' disabled, which cmdStopNN_Click does but cmdReset_Click does not. The button is then
        ' re-enabled for the next network.
        If Not mbQuit Or Not cmdStopNN.Enabled Then
            moNeuralNet.SetCertainty(nBestEpoch, afCertainty, afCertaintyVal, afFitness)
            moNeuralNet.SaveNetwork(bLong, sUniqueID, sSymbol, dEndDate, nIndividual)
            cmdStopNN.Enabled = True
        End If

        ' Runs on every path, saved or not, so the next pass starts from a reset network.
        moNeuralNet.ResetNetwork()

    End Sub


End Class
