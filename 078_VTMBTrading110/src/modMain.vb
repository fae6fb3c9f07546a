''' <summary>
''' Holds project-wide name constants and the path of the strong-name key file.
''' </summary>
Friend Module modMain

Friend Const PROJECT_NAME As String = "MB Trading Brokerage Library"
Friend Const PROJECT_NAME_SHORT As String = "MBTrading"
Friend Const PROJECT_NAMESPACE As String = "VTMBTrading110"

Friend Const PROJECT_ASSEMBLY_KEY As String = "U:\VB60\Dlls\MBTrading.snk"

End Module
