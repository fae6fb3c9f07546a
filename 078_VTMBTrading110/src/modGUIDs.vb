''' <summary>
''' Holds the assembly GUID string as a single module-level constant.
''' </summary>
Friend Module modGUIDs
    
    ' class guids
    Friend Const ASSEMBLY_GUID As String = "ECEF221D-4230-4BEF-B3D3-0510A7732B48"

End Module
