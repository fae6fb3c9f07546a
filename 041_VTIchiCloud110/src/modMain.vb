' Holds the project's name, short name, namespace and log file name as Friend constants visible
' across this assembly.
Option Strict On
Option Explicit On

Module modMain
    Friend Const PROJECT_NAME As String = "Ichimoku Library"                    ' our name
    Friend Const PROJECT_NAME_SHORT As String = "Ichimoku"                        ' our name
    Friend Const PROJECT_NAMESPACE As String = "VTIchimoku110"
    Friend Const LOGFILE As String = "VelmeVik.log"                         ' log file
End Module
