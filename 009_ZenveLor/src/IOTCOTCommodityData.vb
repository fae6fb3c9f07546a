''' <summary>
''' Read-only commodity, exchange and description strings that IOTDP.Initialize receives.
''' </summary>
<System.Runtime.InteropServices.Guid("C300120F-7837-4279-A2D8-B151A5459DBC")> _
Public Interface IOTCOTCommodityData
	ReadOnly Property Commodity() As String
	ReadOnly Property Exchange() As String
	ReadOnly Property Description() As String
End Interface
