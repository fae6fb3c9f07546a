Imports System.Runtime.InteropServices

<Guid("93C9CBE8-FB86-490D-B542-6D5A363A0757")>
Public Enum enuSystemSignalsMethod
   ''' <summary>
   ''' OFF is 0, the default, and values run up to PERCENT at 3.
   ''' </summary>
   enuSystemSignalsMethodOFF      'ignore
   enuSystemSignalsMethodANY      'one or more
   enuSystemSignalsMethodALL      'every one
   enuSystemSignalsMethodPERCENT  'percent
End Enum
