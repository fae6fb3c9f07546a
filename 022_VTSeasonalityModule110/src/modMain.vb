''' <summary>
''' Names, namespace and log file name, kept as constants for use within this assembly.
''' </summary>
Module modMain
    Friend Const PROJECT_NAME As String = "Seasonality MOdule"
    Friend Const PROJECT_NAME_SHORT As String = "Seasonality"

    Friend Const PROJECT_NAMESPACE As String = "VTSeasonality110"
    Friend Const LOGFILE As String = "OT.log"
End Module
