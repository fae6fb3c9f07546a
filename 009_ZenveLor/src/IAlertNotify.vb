''' <summary>
''' Callback sink called through AlertFired with the alert that fired; Name labels it.
''' </summary>
<System.Runtime.InteropServices.Guid("8DCAFD55-28D0-45D2-9CB4-340792EB7826")> Public Interface IAlertNotify
    ReadOnly Property Name() As String

    Sub AlertFired(ByVal oAlert As IAlert)
End Interface
