''' <summary>
''' Holds one fixed assembly GUID string, visible only within this assembly.
''' </summary>
Friend Module modGUIDs
    Friend Const ASSEMBLY_GUID As String = "D7F0D352-2A65-4391-ABE4-A1C89B3AA3F1"
End Module
