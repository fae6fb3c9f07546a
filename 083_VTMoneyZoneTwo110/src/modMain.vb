' Defines the project's display name, short name, namespace string and log file name as constants.
Option Explicit On
Option Strict On

Module modMain

    Friend Const PROJECT_NAME As String = "Money Zone Two Library"
    Friend Const PROJECT_NAME_SHORT As String = "MoneyZone2"
    Friend Const PROJECT_NAMESPACE As String = "VTMoneyZone2110"
    Friend Const LOGFILE As String = "VelmeVik.log"

End Module
