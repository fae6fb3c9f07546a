' Holds project-wide name, namespace and log file name constants for this assembly.
Option Strict On
Friend Module modMain
    Friend Const PROJECT_NAME As String = "TurtleTrader"
    Friend Const PROJECT_NAME_SHORT As String = "TurtleTrader"
    Friend Const PROJECT_NAMESPACE As String = "VTTurtleTrader110"
    Friend Const LOGFILE As String = "VelmeVik.log"
End Module
