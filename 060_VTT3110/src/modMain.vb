' Holds project name, namespace and log file name constants, visible only within this assembly.
Option Strict On
Option Explicit On

Friend Module modMain

    'Project/assembly information
    Friend Const PROJECT_NAME As String = "T3"
    Friend Const PROJECT_NAME_SHORT As String = "T3"
    Friend Const PROJECT_NAMESPACE As String = "VTT3110"
    Friend Const LOGFILE As String = "VelmeVik.log"

End Module
