' Holds one fixed GUID string that only code inside this assembly can see.
Option Strict Off
Option Explicit On

Friend Module modGUIDs
    Friend Const ASSEMBLY_GUID As String = "7644B98D-7C53-4C92-AAF1-591D08DCA218"
End Module
