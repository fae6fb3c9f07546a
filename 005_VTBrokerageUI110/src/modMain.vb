' Holds the project's long and short names, its namespace and its key-file path as constants that
' only this assembly can see.
Option Strict Off
Option Explicit On

Module modMain
    Friend Const PROJECT_NAME As String = "Brokerage User Interface Library"
    Friend Const PROJECT_NAME_SHORT As String = "BrokerageUI"
    Friend Const PROJECT_NAMESPACE As String = "VTBrokerageUI110"
    Friend Const PROJECT_ASSEMBLY_KEY As String = "U:\VB60\Dlls\BrokerageUI.snk"
End Module
