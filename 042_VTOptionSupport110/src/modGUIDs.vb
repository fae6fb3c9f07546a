''' <summary>
''' Holds the assembly's fixed GUID as a string constant for use within the assembly.
''' </summary>
Friend Module modGUIDs
    Friend Const ASSEMBLY_GUID As String = "897FF13C-F86F-43D5-AEBE-6D5C1E022315"
End Module
