''' <summary>
''' Holds a single GUID string constant, visible only within this assembly.
''' </summary>
Friend Module modGUIDs

    Friend Const ASSEMBLY_GUID As String = "7E07563E-457C-4929-95E6-7D017D33604B"

End Module
