''' <summary>
''' Fills the ByRef anColor array with colors for one chart zone, area and record range.
''' </summary>
Public Interface IChartTemplate

  Function GetColorArray(ByVal oDP As COTDPBase, ByVal nChartZone As enuPCDChartZone, ByVal sArea As String, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByRef anColor() As Integer) As Boolean
End Interface
