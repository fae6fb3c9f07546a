Imports System.Runtime.InteropServices

<Guid("22C06B10-E086-476C-BE4E-50E2A5695088")>
Public Enum enuSignalAlertDirections
   ''' <summary>
   ''' Both is 0, the value an unset direction field takes.
   ''' </summary>
   Both

   ''' <summary>
   ''' Signal Alert for Positive directed system
   ''' </summary>
   SigLong

   ''' <summary>
   ''' Signal Alert for Negative direct system
   ''' </summary>
   SigShort
End Enum
