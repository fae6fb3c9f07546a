' Project-wide name constants and the log file name, visible across the assembly through Friend
' access.
Option Strict On

Imports ZenveLor
Module modMain
    Friend Const PROJECT_NAME As String = "OptionModule"
    Friend Const PROJECT_NAME_SHORT As String = "OptionModule"
    Friend Const PROJECT_NAMESPACE As String = "VTOptionModule110"
    Friend Const LOGFILE As String = "VelmeVik.log"

End Module
