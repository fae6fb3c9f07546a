''' <summary>
''' Callback sink for account events (added, removed, updated, changed, default changed, equity
''' curve updated), each passing the affected account; Name labels the sink.
''' </summary>
<System.Runtime.InteropServices.Guid("850A7CAB-4B83-4DC2-95C5-3070C5C65BB4")> Public Interface IAccountEventsNotify

	Sub AccountAdded(ByVal oAccount As IAccount)

	Sub AccountRemoved(ByVal oAccount As IAccount)

	Sub AccountUpdated(ByVal oAccount As IAccount)

	Sub AccountChanged(ByVal oAccount As IAccount)

	Sub AccountDefaultChanged(ByVal oAccount As IAccount)

	Sub EquityCurveUpdated(ByVal oAccount As IAccount)

	ReadOnly Property Name() As String

End Interface
