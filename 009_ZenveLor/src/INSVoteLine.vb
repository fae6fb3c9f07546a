''' <summary>
''' Read-only view of a vote line for each periodicity and compression pair. NumVotedSignals and
''' NumOrders give counts, and the matching calls fill caller arrays ByRef and return a count.
''' Statistics come back in a TSTATS.
''' </summary>
<System.Runtime.InteropServices.Guid("E5097FF4-F026-4323-86B1-31D3E77739EA")> _
Public Interface INSVoteLine
	Function NumVotedSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
	Function VotedSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef anSig() As Integer, ByRef anRec() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short) As Integer

	Function NumOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
	Function GetOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef atOrders() As COrderStrategy) As Integer

	'Statistics
	Sub VotedStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tStats As TSTATS)
End Interface
