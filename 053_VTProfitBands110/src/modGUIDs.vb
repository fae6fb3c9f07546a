Option Explicit On
Option Strict On

''' <summary>
''' The assembly GUID is kept as a bare hyphenated string without braces.
''' </summary>
Friend Module modGUIDs

	'*******************************
	' GUIDs for the Class Factories
	'*******************************

	' CLSID_Assembly
	Public Const ASSEMBLY_GUID As String = "96F654EF-E6CD-4454-8A11-EC71F8AF0FA3"

End Module
