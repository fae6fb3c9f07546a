' Trains a long consensus matrix and then a short one, showing progress in a status bar, a
' settings panel and a certainty curve. Run drives the whole sequence. For each matrix that has
' inputs and whose TrainFor allows it, Run binds the matrix to moMatrix and sizes its certainty
' array through PrepareControls. It then fetches and resizes a data set, mines a grid when no
' stored statistics load, and trains and saves through RunMatrix. While training runs, moMatrix
' raises Message and Run events, which update the status bar and the curve. Stop, Reset and
' closing the form all call Quit(True), and the enabled state of cmdStop tells RunMatrix whether a
' partial result should still be saved.
Option Strict On

Imports System.Runtime.InteropServices
Imports ZenveLor.modMain
Imports ZenveLor

Public Class frmMatrixRun

    ''' <summary>
    ''' Declared WithEvents so the Message and Run handlers follow whichever matrix is currently
    ''' assigned: first the long one, then the short one. It is set to Nothing when Run finishes, so
    ''' FormClosed then skips Quit.
    ''' </summary>
    Private WithEvents moMatrix As CMatrix

    Dim WithEvents ctlFitnessCurve1 As New VelnoMex.ctlCurvePlot
    ''' <summary>
    ''' Holds the result of PerformTraining for the last phase; when True, the short phase is
    ''' skipped.
    ''' </summary>
    Dim mbQuit As Boolean
    ''' <summary>
    ''' Last iteration reached by the long phase, used as the x extent of the long curve while the
    ''' short phase is plotted.
    ''' </summary>
    Dim mnLastIter As Integer
    ''' <summary>
    ''' Certainty per iteration, indexed by iteration number; PrepareControls sizes it to Epochs + 1
    ''' elements.
    ''' </summary>
    Dim mafCertaintyLong() As Single
    Dim mafCertaintyShort() As Single
    ''' <summary>
    ''' True during the long phase; chooses the status label and which curves are plotted.
    ''' </summary>
    Dim mbLong As Boolean
    Dim WithEvents ctlMatrixSettings1 As New ctlMatrixSettings

    ''' <summary>
    ''' Sizes the curve plot and the settings panel to the placeholder labels on the form.
    ''' </summary>
    Protected Overrides Sub InitializeNSComponents()
        ctlFitnessCurve1.SetControlSize(lblctlFitnessCurve1)
        ctlMatrixSettings1.SetControlSize(lblctlMatrixSettings1)
    End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Train Consensus Matrix")
        Me.fraCertaintyResults.Text = TL("Certainty Results")
        Me.cmdStop.Text = TL("&Stop")
        Me.cmdOk.Text = TL("&OK")
    End Sub

    ''' <summary>
    ''' Quits without disabling cmdStop, so if PerformTraining reports a quit, RunMatrix does not
    ''' save the matrix.
    ''' </summary>
    Private Sub cmdReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdReset.Click
        Const sPROCEDURE As String = "cmdStop_Click"
        Dim sNativeError As String = String.Empty

        Try

            Dim sMsg As String = TL("Do you want to stop training and discard the current matrix?")
            Dim enuResult As MsgBoxResult = MsgBox(sMsg, MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, TL("Reset"))
            If enuResult = MsgBoxResult.Yes Then
                sbMainStatus.Panels(0).Text = TL("Wait please...")
                sbMainStatus.Panels(1).Text = TL("")
                moMatrix.Quit(True)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Disabling cmdStop after Quit is the signal RunMatrix reads to save the partially trained
    ''' matrix anyway.
    ''' </summary>
    Private Sub cmdStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdStop.Click
        Const sPROCEDURE As String = "cmdStop_Click"
        Dim sNativeError As String = String.Empty

        Try
            Dim enuResult As MsgBoxResult = MsgBox(TL("The training process is not over.  Do you want to stop and save the current matrix?"), _
            MsgBoxStyle.Question Or MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical, _
            TL("Stop Training"))

            If enuResult = MsgBoxResult.Ok Then
                sbMainStatus.Panels(0).Text = TL("Wait please...")
                sbMainStatus.Panels(1).Text = TL("")
                moMatrix.Quit(True)
                cmdStop.Enabled = False
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Also called directly from Run to post phase messages; callers pass " " to blank the second
    ''' panel.
    ''' </summary>
    Private Sub moMatrix_Message(ByVal sMessage1 As String, ByVal sMessage2 As String) Handles moMatrix.Message
        Const sPROCEDURE As String = "moMatrix_Message"
        Dim sNativeError As String = String.Empty

        Try
            ' After the status bar is disposed it no longer belongs to a form, so late events from
            ' the matrix are ignored here.
            If sbMainStatus.FindForm Is Nothing Then Exit Sub

            ' An empty string leaves that panel unchanged.
            If sMessage1.Length > 0 Then sbMainStatus.Panels(0).Text = sMessage1
            If sMessage2.Length > 0 Then sbMainStatus.Panels(1).Text = sMessage2

            ' Forces an immediate repaint so the message appears while the work continues.
            Refresh()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Called once per iteration with that iteration's number, which indexes afCertainty; negative
    ''' certainties are shown as 0.
    ''' </summary>
    Private Sub moMatrix_Run(ByVal lCurrentRecord As Integer, ByVal afCertainty() As Single) Handles moMatrix.Run
        Const sPROCEDURE As String = "moMatrix_Run"
        Static nHour As Integer
        Static nMin As Integer
        Static nSec As Integer
        Static nMSec As Integer
        Static nMinElapsed As Single
        Dim sNativeError As String = String.Empty

        Try
            If sbMainStatus.FindForm Is Nothing Then
                Exit Sub
            End If

            With sbMainStatus.Panels(0)
                .Text = TL("Training Matrix for " & CStr(IIf(mbLong, "Longs", "Shorts")) & " - Iteration: " & lCurrentRecord & _
                                    ". Certainty: " & CStr(IIf(afCertainty(lCurrentRecord) > 0, afCertainty(lCurrentRecord), 0)) & " %.")
            End With

            ' The static fields keep the time of iteration 1, and iteration 2 stores the elapsed
            ' minutes as the per-iteration cost. For example, 10:59:50.500 then 11:00:05.000 gives
            ' 60 - 59 - 0.75 - 0.0083 ≈ 0.242 minutes. The short phase restarts at iteration 1, so
            ' the estimate is retaken.
            If lCurrentRecord = 1 Then
                nHour = Date.Now.Hour
                nMin = Date.Now.Minute
                nSec = Date.Now.Second
                nMSec = Date.Now.Millisecond
            ElseIf lCurrentRecord = 2 Then
                nMinElapsed = CSng(((Date.Now.Hour - nHour) * 60) + (Date.Now.Minute - nMin) + _
                    (CDbl(Date.Now.Second - nSec) / 60) + (CDbl(Date.Now.Millisecond - nMSec) / 60000))
            End If

            'But not on the first run to allow for math overhead
            If lCurrentRecord > 1 Then
                ' The long phase plots the long curve up to the current iteration. The short phase
                ' plots the finished long curve up to mnLastIter, with the short curve up to the
                ' current iteration.
                If mbLong Then
                    ctlFitnessCurve1.Initialize(TL("Certainty"), "", TL("Iterations"), 99, False, lCurrentRecord, Nothing, Nothing, mafCertaintyLong, 0, Nothing, Nothing, False)
                Else
                    ctlFitnessCurve1.Initialize(TL("Certainty"), "", TL("Iterations"), 99, False, mnLastIter, Nothing, Nothing, mafCertaintyLong, lCurrentRecord, Nothing, mafCertaintyShort, False)
                End If
                ctlFitnessCurve1.Refresh()
                ' Remaining iterations times the per-iteration minutes, rounded by CInt; for
                ' example, Epochs 100 at iteration 40 with 0.25 minutes gives 15.
                Dim nMinRemaining As Integer = CInt((moMatrix.Epochs - lCurrentRecord) * nMinElapsed)
                sbMainStatus.Panels(1).Text = TL(nMinRemaining & " minute" & CStr(IIf(nMinRemaining <> 1, "s", "")) & " remaining.")
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeError, True)
        End Try
    End Sub

    ''' <summary>
    ''' The status bar is disposed first so any event still arriving exits early. Close then raises
    ''' FormClosed, which quits a matrix that is still running.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        Const sPROCEDURE As String = "cmdOk_Click"
        Dim sNativeError As String = String.Empty

        Try
            sbMainStatus.Dispose()
            Close()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeError, True)
        End Try
    End Sub

    Private Sub frmMatrixRun_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Const sPROCEDURE As String = "frmMatrixRun_FormClosed"
        Dim sNativeError As String = String.Empty

        Try
            If Not moMatrix Is Nothing Then moMatrix.Quit(True)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Trains the long matrix, then the short one, on the caller's thread, and closes the form when
    ''' both are done. The short phase is skipped if the long one quit.
    ''' </summary>
    Public Sub Run(ByVal sUniqueID As String, ByVal sSymbol As String, ByVal oLongMatrix As CMatrix, ByVal oShortMatrix As CMatrix, _
                        ByVal anLongInputTypes() As Integer, ByVal anShortInputTypes() As Integer, _
                        ByVal bCheckConvergence As Boolean)
        Const sPROCEDURE As String = "Run"
        Dim sNativeError As String = String.Empty
        Dim abLongArray(,) As Boolean, abLongArrayPartial(,) As Boolean
        Dim abShortArray(,) As Boolean
        Dim afLongArray(,) As Single, afLongArrayPartial(,) As Single
        Dim afShortArray(,) As Single
        Dim afTarget() As Single, afTargetPartial() As Single, afTargetShort() As Single

        Try
            ' A data-mining matrix has no certainty results to show, so the frame is hidden and
            ' the form shrinks by its height.
            If Not oLongMatrix Is Nothing AndAlso oLongMatrix.DataMining Then
                fraCertaintyResults.Visible = False
                Me.Height = Me.Height - fraCertaintyResults.Height
            End If

            'Get the input data for the training
            goProcess.PauseQueue(True)
            ' The Finally block resumes the process queue however the training ends.
            Try
                goProcess.DoEvents(True)

                cmdStop.Enabled = True
                cmdReset.Enabled = True

                ' A fresh matrix keeps moMatrix non-null for the Quit(False) call after the
                ' phases, even when neither matrix is trained.
                moMatrix = New CMatrix
                If Not oLongMatrix Is Nothing Then
                    ' The long phase runs unless TrainFor is enuShort.
                    If oLongMatrix.Inputs > 0 AndAlso oLongMatrix.TrainFor <> CMatrix.enuTrainFor.enuShort Then

                        oLongMatrix.SetBinArray(anLongInputTypes)
                        moMatrix = oLongMatrix
                        PrepareControls(moMatrix, True, sSymbol)
                        moMatrix_Message("Getting Data Samples for Long Matrix.", " ")
                        ' Returns the number of samples; with zero, no training happens, but the
                        ' settings panel is still terminated.
                        Dim lDataItems As Integer = moMatrix.GetDataSet(sUniqueID, afLongArray, abLongArray, afTarget, True, sSymbol)

                        If lDataItems > 0 Then
                            moMatrix_Message("Resizing Data Set for Long Matrix.", " ")
                            lDataItems = moMatrix.ResizeDataSet(afLongArray, abLongArray, afTarget, afLongArrayPartial, abLongArrayPartial, afTargetPartial, lDataItems, moMatrix.MaxSamples, sUniqueID, True)
                            ' When no stored statistics load, a grid is mined first, and bMining
                            ' is passed on so SaveMatrix knows the grid was created.
                            Dim bMining As Boolean = Not moMatrix.LoadMatrixStatistics(True, sUniqueID, sSymbol)

                            If bMining Then
                                moMatrix_Message("Data Mining for Long Matrix.", " ")
                                moMatrix.CreateGrid(afLongArrayPartial, afTargetPartial, abLongArray, lDataItems, anLongInputTypes, sUniqueID, True, sSymbol)
                            End If

                            moMatrix_Message("Training for Long Matrix.", " ")
                            RunMatrix(sUniqueID, afLongArrayPartial, abLongArrayPartial, afTargetPartial, mafCertaintyLong, True, sSymbol, bCheckConvergence, anLongInputTypes, bMining)

                        End If
                        ctlMatrixSettings1.Terminate()
                    End If
                End If

                If Not oShortMatrix Is Nothing Then
                    ' The short phase runs unless TrainFor is enuLong, and only if the long phase
                    ' did not quit.
                    If oShortMatrix.Inputs > 0 AndAlso oShortMatrix.TrainFor <> CMatrix.enuTrainFor.enuLong AndAlso Not mbQuit Then
                        oShortMatrix.SetBinArray(anShortInputTypes)
                        moMatrix = oShortMatrix
                        PrepareControls(moMatrix, False, sSymbol)
                        moMatrix_Message("Getting Data Samples for Short Matrix.", " ")
                        Dim lDataItems As Integer = moMatrix.GetDataSet(sUniqueID, afShortArray, abShortArray, afTargetShort, False, sSymbol)

                        If lDataItems > 0 Then
                            moMatrix_Message("Resizing Data Set for Short Matrix.", " ")
                            ' The short phase reuses the long "Partial" variables as output
                            ' buffers for its resized set.
                            lDataItems = moMatrix.ResizeDataSet(afShortArray, abShortArray, afTargetShort, afLongArrayPartial, abLongArrayPartial, afTargetPartial, lDataItems, moMatrix.MaxSamples, sUniqueID, False)
                            Dim bMining As Boolean = Not moMatrix.LoadMatrixStatistics(False, sUniqueID, sSymbol)

                            If bMining Then
                                moMatrix_Message("Data Mining for Short Matrix.", " ")
                                moMatrix.CreateGrid(afLongArrayPartial, afTargetPartial, abShortArray, lDataItems, anShortInputTypes, sUniqueID, False, sSymbol)
                            End If

                            moMatrix_Message("Training Short Matrix.", " ")
                            RunMatrix(sUniqueID, afLongArrayPartial, abLongArrayPartial, afTargetPartial, mafCertaintyShort, False, sSymbol, bCheckConvergence, anShortInputTypes, bMining)
                        End If
                        ctlMatrixSettings1.Terminate()
                    End If
                End If
                ' Ends the last matrix with Quit(False) once training is complete, then disables
                ' the buttons.
                moMatrix.Quit(False)
                cmdStop.Enabled = False
                cmdReset.Enabled = False

                ' Disposing the status bar makes the event handlers exit before the form closes.
                sbMainStatus.Dispose()

                moMatrix = Nothing
                goProcess.DoEvents(True)
                Close()

            Finally
                goProcess.PauseQueue(False)
            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Must be called after moMatrix is assigned, because the certainty array is sized from
    ''' moMatrix.Epochs rather than from oMatrix.
    ''' </summary>
    Private Sub PrepareControls(ByVal oMatrix As CMatrix, ByVal bLong As Boolean, ByVal sSymbol As String)
        ' Set before training starts so the Run handler labels and plots the right phase.
        mbLong = bLong

        ctlMatrixSettings1.Initialize(oMatrix, False, False, Nothing)
        ctlMatrixSettings1.Refresh()
        If bLong Then
            ' ReDim to Epochs gives indices 0 to Epochs, so each iteration number from 1 to Epochs
            ' has a slot.
            ReDim mafCertaintyLong(moMatrix.Epochs)
        Else
            ReDim mafCertaintyShort(moMatrix.Epochs)
        End If
        Dim sSymbolDisplay As String
        ' With no symbol, sSymbolDisplay stays Nothing and the title is just "Train Matrix".
        If Not sSymbol Is Nothing AndAlso sSymbol <> String.Empty Then sSymbolDisplay = TL(" - Symbol: " & sSymbol)
        Me.Text = TL("Train Matrix" & sSymbolDisplay)
    End Sub


    ''' <summary>
    ''' Trains the current matrix, records mbQuit and the last iteration, saves when allowed, and
    ''' resets the matrix for the next phase.
    ''' </summary>
    Private Sub RunMatrix(ByVal sUniqueID As String, ByVal afDataSet(,) As Single, ByVal abDataSet(,) As Boolean, _
                        ByVal afTarget() As Single, ByRef afCertainty() As Single, ByVal bLong As Boolean, _
                        ByVal sSymbol As String, ByVal bCheckConvergence As Boolean, ByVal anInputTypes() As Integer, _
                        ByVal bMining As Boolean)
        Dim lLastIter As Integer

        'Process the weights to train the matrix
        mbQuit = moMatrix.PerformTraining(afDataSet, abDataSet, afTarget, afCertainty, lLastIter, bCheckConvergence, anInputTypes)
        mnLastIter = lLastIter

        'Save the results if the matrix completed
        If Not mbQuit Or cmdStop.Enabled = False Then
            moMatrix.SetCertainty(lLastIter, afCertainty)
            moMatrix.SaveMatrix(bLong, sUniqueID, sSymbol, bMining)
            ' Re-enabled so the next phase starts with Stop available and no pending save request.
            cmdStop.Enabled = True
        End If

        ' Runs whether or not the matrix was saved.
        moMatrix.ResetMatrix()
    End Sub

End Class
