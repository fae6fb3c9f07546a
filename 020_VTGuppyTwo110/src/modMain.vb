''' <summary>
''' Declares one public constant holding a log file name.
''' </summary>
Module modMain
	
	Public Const LOGFILE As String = "VelmeVik.log"
	
End Module
