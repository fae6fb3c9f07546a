''' <summary>
''' Holds the log file name as a public constant.
''' </summary>
Friend Module modMain
    Public Const LOG_FILE As String = "VelmeVik.log"
End Module
