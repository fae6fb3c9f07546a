''' <summary>
''' Shared constants: colour values in packed integer form, a log file name, and the lowest finite
''' Single, available for use as a floor value.
''' </summary>
Friend Module modGeneral
   Public Const DARKGREY As Integer = &H808080
   Public Const DARKRED As Integer = &HFF
   Public Const BRIGHTRED As Integer = &H80FF
   Public Const BRIGHTPURPLE As Integer = &HFF60E0
   Public Const GREEN As Integer = &HC000&        'medium green
   Public Const YELLOW As Integer = &HFFFF&       'yellow
   Public Const WHITE As Integer = &HFFFFFF       'white
   Public Const BLACK As Integer = &H0            'black

   Public Const LOGFILE As String = "VelmeVik.log"

   Public Const FLT_FLOOR As Single = -3.4028235E+38!
End Module
