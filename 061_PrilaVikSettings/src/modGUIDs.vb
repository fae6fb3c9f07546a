''' <summary>
''' Holds two fixed GUID strings, one for a class identifier and one for an interface identifier,
''' visible across the project.
''' </summary>
Friend Module modGUIDs
	
	Friend Const CUtilityClassId As String = "943E1548-B5CD-4CDB-97F4-AA98D66AC0EB"
	Friend Const CUtilityInterfaceId As String = "3BB9C026-A220-4784-B3A0-326BA8E6E0E5"
	
End Module
