Option Strict On
Option Explicit On

Module modGUIDs
    'NOTE: for libraries, only the ASSEMBLY_GUID will ever be used
    Friend Const ASSEMBLY_GUID As String = "5CFCA3FD-443C-463B-8C50-615F374D6D6F"
End Module
