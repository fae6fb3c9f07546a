''' <summary>
''' Gives the assembly one fixed identifier string as a Friend constant, readable anywhere inside
''' this assembly but not from other assemblies.
''' </summary>
Friend Module modGUIDs

	' ====================================================================================================================================================
	'   Assembly GUID
	' ====================================================================================================================================================
	Friend Const ASSEMBLY_GUID As String = "3EB91902-B79A-457A-B8B3-9E999C7E4D36"

End Module
