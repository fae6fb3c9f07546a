''' <summary>
''' Holds one fixed GUID string constant visible across this assembly.
''' </summary>
Module modGUIDs

    Friend Const ASSEMBLY_GUID As String = "B79374FA-ABFA-45D9-BCF2-7B5C6F183127"

End Module
