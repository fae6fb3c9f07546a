''' <summary>
''' Holds the assembly's GUID string as an assembly-visible constant.
''' </summary>
Module modGUIDs
    'Assembly GUID
    Friend Const ASSEMBLY_GUID As String = "6CBBAE61-286A-4A4E-B1B9-B7F657C6A502"
End Module
