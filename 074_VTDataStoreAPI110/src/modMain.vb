''' <summary>
''' Keeps the project's display name and short name (both currently the same value), its namespace
''' string, and the executable name of a separate engine process, declared Friend so they stay
''' visible only inside this assembly.
''' </summary>
Module modMain

    ' **********************************************************************************
    '   modMain
    ' **********************************************************************************
    '   Purpose:  
    '       Stores app-wide constants.
    ' **********************************************************************************
    Friend Const PROJECT_NAME As String = "DataStore"
    Friend Const PROJECT_NAME_SHORT As String = "DataStore"
    Friend Const PROJECT_NAMESPACE As String = "VTDataStore110"

    '   .Net
    Friend Const ENGINE_PROCESS_NAME As String = "VTDataStoreEngine30.EXE"

End Module
