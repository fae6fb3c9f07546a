Option Explicit On
Option Strict On

'================================================================
'   Module GUIDs
'----------------------------------------------------------------
'   Purpose: module-level constant declarations for GUIDs
'================================================================
Module modGUIDs

    ''' <summary>
    ''' PROJECT_NAMESPACE repeats the Namespace declared in these files; rename both together.
    ''' </summary>
    Friend Const PROJECT_NAME As String = "VBAParser"
    Friend Const PROJECT_NAME_SHORT As String = "VBAParser"
    Friend Const PROJECT_NAMESPACE As String = "NorraVel"

    ''  This GUID relates to the ParseVTL object; v11 conversion
    Friend Const ASSEMBLY_GUID As String = "7432AB56-7CAC-4855-A62C-70E915E57C04"

End Module
