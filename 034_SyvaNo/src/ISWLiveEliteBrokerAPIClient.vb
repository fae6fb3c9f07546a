Public Interface ISWLiveEliteBrokerAPIClient
    Sub OperationInvoke(ByVal oDelegate As [Delegate], ByVal ParamArray aoArgs() As Object)
    Sub [Error](ByVal sMessage As String)
End Interface
