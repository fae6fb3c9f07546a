' Holds the fixed GUID string used as this assembly's identifier.
Option Strict Off
Option Explicit On

Friend Module modGUIDs

	' CONSTANTS
	'===========================================================

    Friend Const ASSEMBLY_GUID As String = "CE4AEEFF-AB07-4430-ACBF-FFA79C8469C4"

End Module
