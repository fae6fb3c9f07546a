Friend Module modMain
'Common constants for the project.
Friend Const PROJECT_NAME As String = "Hurst Cycle Trader Library"
Friend Const PROJECT_NAME_SHORT As String = "HurstCycleTrader"
''' <summary>
''' This must match the Namespace declared in these files.
''' </summary>
Friend Const PROJECT_NAMESPACE As String = "VTHurstCycleTrader110"
''' <summary>
''' This is the log file name shared across the project.
''' </summary>
Friend Const LOGFILE As String = "VelmeVik.log"

End Module  'modMain
