' Declares assembly-wide constants for the project names, namespace and log file name.
Option Strict Off
Option Explicit On

Module modMain

    Friend Const PROJECT_NAME As String = "NSP-33 Library"
    Friend Const PROJECT_NAME_SHORT As String = "NSP33"
    Friend Const PROJECT_NAMESPACE As String = "VTNSP33110"

    Friend Const LOGFILE As String = "VelmeVik.log"

End Module
