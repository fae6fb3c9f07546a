''' <summary>
''' Holds the project's full name, short name and namespace as Friend constants.
''' </summary>
Module modMain

    Friend Const PROJECT_NAME As String = "Rising Stop Library"
    Friend Const PROJECT_NAME_SHORT As String = "RisingStop"
    Friend Const PROJECT_NAMESPACE As String = "VTRisingStop110"

End Module
