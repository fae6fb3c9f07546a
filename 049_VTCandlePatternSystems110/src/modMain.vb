Option Strict Off
Option Explicit On

Module modMain
   ''' <summary>
   ''' File name without a directory, so where the log lands depends on how callers add a path.
   ''' </summary>
   Public Const LOGFILE As String = "VelmeVik.log"

End Module
