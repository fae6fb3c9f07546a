''' <summary>
''' Gathers three project-name string constants, visible only inside this assembly.
''' </summary>
Module modMain

    Friend Const PROJECT_NAME As String = "NSP-31 Library"
    Friend Const PROJECT_NAME_SHORT As String = "NSP31"
    Friend Const PROJECT_NAMESPACE As String = "RALVOFEN"

End Module
