''' <summary>
''' Holds the assembly's GUID text as a constant visible only within this project.
''' </summary>
Friend Module modGUIDs

    Friend Const ASSEMBLY_GUID As String = _
        "93E1F8B7-385B-492E-B0A4-3D8DFA582CE2"

End Module
