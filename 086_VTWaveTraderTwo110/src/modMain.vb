''' <summary>
''' Project-wide constants for the project's full and short names, its namespace and a log file
''' name.
''' </summary>
Module modMain
    Friend Const PROJECT_NAME As String = "WaveTraderTwo"
    Friend Const PROJECT_NAME_SHORT As String = "WaveTraderTwo"
    Friend Const PROJECT_NAMESPACE As String = "VTWaveTraderTwo110"
    Friend Const LOGFILE As String = "VelmeVik.log"
End Module
