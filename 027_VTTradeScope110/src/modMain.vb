' Defines the project's display names and namespace as assembly-wide constants.
Imports ZenveLor

Module modMain
    ' general
    Friend Const PROJECT_NAME As String = "TradeScope Library"
    Friend Const PROJECT_NAME_SHORT As String = "TradeScope"
    Friend Const PROJECT_NAMESPACE As String = "VTTradeScope110"
End Module
