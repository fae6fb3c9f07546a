Imports Xunit

Public Class AxMMControlTests

    ''' <summary>
    ''' A button click of the control reaches the wrapper's event through its event sink, and the
    ''' cancel a handler sets goes back to the control.
    ''' </summary>
    <Fact>
    Public Sub ClickReachesTheHandlerAndItsCancelGoesBack()
        Dim oControl As New AxMCI.AxMMControl
        Dim oSender As Object = Nothing
        AddHandler oControl.PlayClick, Sub(sender As Object, e As AxMCI.DmciEvents_PlayClickEvent)
                                           oSender = sender
                                           e.cancel = 1
                                       End Sub
        Dim nCancel As Short = 0
        Dim oSink As MCI.DmciEvents = New AxMCI.AxMMControlEventMulticaster(oControl)
        oSink.PlayClick(nCancel)
        Assert.Same(oControl, oSender)
        Assert.Equal(1S, nCancel)
    End Sub

End Class
