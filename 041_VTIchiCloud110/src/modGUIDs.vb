' Holds the assembly GUID as a module-wide constant string.
Option Strict Off
Option Explicit On

Module modGUIDs
    Friend Const ASSEMBLY_GUID As String = "9CF76022-26B6-4C91-AF21-FA0080CD9FE2"
End Module
