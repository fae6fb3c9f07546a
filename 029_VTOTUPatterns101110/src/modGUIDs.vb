''' <summary>
''' Holds the assembly's GUID string as a Friend constant.
''' </summary>
Friend Module modGUIDs

    Friend Const ASSEMBLY_GUID As String = "821D2A45-C8B2-4D5B-A86F-AC18ABCB08D2"

End Module
