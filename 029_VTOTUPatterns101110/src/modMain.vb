''' <summary>
''' Holds a single public constant naming a log file.
''' </summary>
Friend Module modMain

#Region "Enumerations"

    Public Const LOG_FILE As String = "VelmeVik.log"

#End Region


End Module
