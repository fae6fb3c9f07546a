''' <summary>
''' Holds the assembly GUID as a constant visible throughout this assembly.
''' </summary>
Module modGUIDs
    Friend Const ASSEMBLY_GUID As String = "F0708842-955D-4F03-B343-DED60B872F4D"

End Module
