''' <summary>
''' Declares one public string constant holding a log file name, visible project-wide.
''' </summary>
Module modMain
Public Const LOGFILE As String = "VelmeVik.log"
End Module
