''' <summary>
''' A user control that shows a real-time provider's status and, when training is allowed, a train
''' button; the host calls Initialize to fill it, clicking raises Train, and exceptions from the
''' Train handlers that pass the native filter are logged.
''' </summary>
Friend Class ctlRTActions
    Inherits ZenveLor.ctlBase

    Public Event Train()


    Protected Overrides Sub TranslateForm()

        fraRealTime.Text = ZenveLor.modLocalize.TL("RT Provider")
        cmdTrain.Text = ZenveLor.modLocalize.TL("Now!")
        lblTrain.Text = ZenveLor.modLocalize.TL("&Train A.I. components")

    End Sub

    Public Sub Initialize(sTitle As String, sStatusLeft As String, sStatusRight As String, _
                          bTrainable As Boolean, dTrainable As Date)
        lblStatusTitle.Text = sTitle
        lblStatusLeft.Text = sStatusLeft
        lblStatusRight.Text = sStatusRight
        ' One flag drives the button and both training labels, so False hides the whole training
        ' area.
        cmdTrain.Enabled = bTrainable
        cmdTrain.Visible = bTrainable
        lblTrain.Visible = bTrainable
        lblTrainDate.Visible = bTrainable
        ' CDate(Nothing) is the default Date value, so an unset date shows an empty label.
        lblTrainDate.Text = IIf(dTrainable = CDate(Nothing), "", dTrainable.ToShortDateString)
    End Sub

    Private Sub cmdTrain_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdTrain.Click
        Dim sPrefix As String = String.Empty

        Try
            ' Train handlers run synchronously inside this Try, so their exceptions reach the
            ' Catch below.
            RaiseEvent Train()
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sPrefix)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, _
                                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrefix, True)
        End Try

    End Sub
End Class
