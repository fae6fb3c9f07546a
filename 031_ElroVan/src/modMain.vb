''' <summary>
''' Holds the project's full name, a short form of it and a namespace name as Friend string
''' constants for use across this assembly.
''' </summary>
Friend Module modMain

	' ====================================================================================================================================================
	'   Internal Constants
	' ====================================================================================================================================================
	Friend Const PROJECT_NAME As String = "Transcend Brokerage Library"
	''' <summary>
	''' Being Const, these values are built into each place that uses them.
	''' </summary>
	Friend Const PROJECT_NAME_SHORT As String = "Transcend"
   Friend Const PROJECT_NAMESPACE As String = "ElroVan"

End Module
