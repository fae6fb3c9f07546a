' Assembly-wide constants, visible only inside this assembly: project names, namespace and the log
' file name.
Option Strict On
Option Explicit On

Module modMain

    Friend Const PROJECT_NAME As String = "GapTrader Library"
    Friend Const PROJECT_NAME_SHORT As String = "GapTrader"
    Friend Const PROJECT_NAMESPACE As String = "VTGapTrader110"

    Friend Const LOGFILE As String = "VelmeVik.log"

End Module
