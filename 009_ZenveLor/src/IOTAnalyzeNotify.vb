<System.Runtime.InteropServices.Guid("658B9C92-FE23-4D0A-9C0F-6F1921A2A447")> _
Public Interface IOTAnalyzeNotify

	'Sent when the strategy code has changed for a Voted Signal
	Overloads Sub NotifyVote(ByVal oAnalysis As IAnalyze, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

	'Sent when the strategy code has changed for a Voted Signal for a Combination System
	Overloads Sub NotifyVoteDSS(ByVal oAnalysis As IAnalyze, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

	'Notify User Components of a change in the Analysis object
	Overloads Sub NotifyChange(ByVal oAnalysis As IAnalyze, ByVal nMessage As enuAnalysisChangedType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
	''' <summary>
	''' The DSS variants parallel NotifyVote and NotifyChange, so implementers must handle both
	''' forms.
	''' </summary>
	Overloads Sub NotifyChangeDSS(ByVal oAnalysis As IAnalyze, ByVal nMessage As enuAnalysisChangedType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

	<System.Runtime.InteropServices.Guid("3C6BA651-BC2D-4C3A-9DD8-DF1CE8D23AAC")> _
	Enum enuAnalysisChangedType 'which analysis thisg is changed
		''' <summary>
		''' These values are explicit so that the integers passed across COM stay fixed. Do not
		''' renumber them.
		''' </summary>
		enuAnalysis_SeizePtrUsage = 0
		enuAnalysis_PtrChanged = 1
		enuAnalysis_StatusChanged = 2
	End Enum

	''' <summary>
	''' Used as a lookup key, so keep it unique among listeners.
	''' </summary>
	ReadOnly Property Name() As String 'Name of the object so its viewdata can be directly enabled/closed. (IE. OT_StrategyViewDataWin)
End Interface
