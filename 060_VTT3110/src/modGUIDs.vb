' Holds the assembly's fixed GUID string as a project-internal constant.
Option Strict On
Option Explicit On


Friend Module modGUIDs

    Friend Const ASSEMBLY_GUID As String = "9089CAB7-5E73-4CA6-917F-88601F12CFB3"

End Module
