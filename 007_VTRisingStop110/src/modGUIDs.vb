''' <summary>
''' Holds the assembly GUID as a project-wide (Friend) string constant.
''' </summary>
Module modGUIDs

    Friend Const ASSEMBLY_GUID As String = "A0242FF4-3EA3-41F6-8733-69C35B72B193"

End Module
