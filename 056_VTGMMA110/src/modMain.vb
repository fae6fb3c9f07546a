' Declares the log file name constant.
Imports ZenveLor

Friend Module modMain

	Public Const LOGFILE As String = "VelmeVik.log"

End Module
