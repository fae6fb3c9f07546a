' Declares one fixed GUID string for the assembly as a module constant.
Option Explicit On
Option Strict On

Module modGUIDs

    Friend Const ASSEMBLY_GUID As String = "127D2EBB-A2A6-4DF1-9897-849FF68D0A68"

End Module
