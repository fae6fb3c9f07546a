' Defines a project-wide log file name as a constant; the module declares no variables or methods.
Option Explicit On

Imports VT.Base

''' <summary>
''' Module members are implicitly Shared, so LOGFILE can be used anywhere in the project without the
''' modMain prefix.
''' </summary>
Module modMain
#Region " Constants "
    '-----------------------------------------------------------------------------------------------------------------------
    Public Const LOGFILE As String = "VelmeVik.log"
#End Region

#Region " Variables "
    '-----------------------------------------------------------------------------------------------------------------------

#End Region

End Module
