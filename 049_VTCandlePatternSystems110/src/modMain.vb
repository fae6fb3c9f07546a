Option Strict Off
Option Explicit On

Module modMain
   ''' <summary>
   ''' File name without a directory, so where the log lands depends on how callers add a path.
   ''' </summary>
   Public Const LOGFILE As String = "VelmeVik.log"

   ''' <summary>
   ''' Longest pattern, in bars from its start to the bar that completes it, that gives a signal (the
   ''' other candle systems pass 250 for it).
   ''' </summary>
   Public Const PREDICTION_PERIOD As Integer = 250

End Module

''' <summary>
''' The candle systems' parameters by name.
''' </summary>
Friend Class SystemParameters
   Public Enum eParameters
      PatternPower = 0
   End Enum
End Class
