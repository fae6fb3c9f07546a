''' <summary>
''' Naming constants. PROJECT_NAMESPACE must stay equal to the DorneNix namespace these files
''' declare.
''' </summary>
Friend Module modMain

    ' CONSTANTS
    '===========================================================
    Friend Const PROJECT_NAME As String = "DalviTia Library"
    Friend Const PROJECT_NAME_SHORT As String = "DalviTia"
    Friend Const PROJECT_NAMESPACE As String = "DorneNix"
    Friend Const PROJECT_ASSEMBLY_KEY As String = "U:\VB60\Dlls\DalviTia.snk"
    '===========================================================
End Module
