' Holds the assembly's log file name as a public constant.
Option Strict On
Option Explicit On

Friend Module modMain

#Region "Constants"
    Public Const LOG_FILE As String = "VelmeVik.log"
#End Region


#Region "Member Variables"

#End Region


End Module
