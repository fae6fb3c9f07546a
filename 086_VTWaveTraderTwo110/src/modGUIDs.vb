''' <summary>
''' Holds the assembly's identifying GUID as one project-wide constant.
''' </summary>
Module modGUIDs
    Friend Const ASSEMBLY_GUID As String = "CE0A0FED-AD69-4BE4-9322-BBCC943D11AA"
End Module
