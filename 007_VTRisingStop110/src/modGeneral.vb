' Holds the trace and log file names and a shared module-level INSMouse reference.
Imports ZenveLor
Module modGeneral
    Public Const VBTRACETXTFILE As String = "RisingStop.txt"
    Public Const LOGFILE As String = "VelmeVik.log"
    Friend goMouse As INSMouse
End Module
