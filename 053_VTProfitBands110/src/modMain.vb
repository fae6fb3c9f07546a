' Holds Friend constants for the project names, the log file name and the line break used in error
' log texts, visible across the assembly.
Option Explicit On
Option Strict On
Imports ZenveLor

Friend Module modMain

    Friend Const PROJECT_NAME As String = "ProfitBands Library"
    Friend Const PROJECT_NAME_SHORT As String = "ProfitBands"
    Friend Const PROJECT_NAMESPACE As String = "VTProfitBands110"
    Friend Const LOGFILE As String = "VelmeVik.log"
    ''' <summary>Line break of the error log texts.</summary>
    Friend Const mcsNEWLINE As String = vbNewLine

End Module
