Imports System.Runtime.InteropServices

<Guid("8231104B-52FB-49CE-ACD2-F01E7B3B2385")>
Public Structure tTrendLine
   ''' <summary>
   ''' Both values are scaled by 65536; a true slope of 0.5 is held as 32768.
   ''' </summary>
   Dim fSlope As Single 'x2 - x1/(y2-y1) * 65536
   Dim fIntercept As Single '(x1 - (x2 - x1/(y2 - y1) * y1)) * 65536
   Dim nStart As Integer 'start array position
   Dim nBroken As Integer 'array position where line broken.
   Dim nStop As Integer 'no stop value (Not Implemented)
   Dim nStopValid As Integer 'no stopvalid (Not Implemented)
   Dim nValid As Integer 'the last date value array position if no break and array end position if break
End Structure
