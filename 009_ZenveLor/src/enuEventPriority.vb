Imports System.Runtime.InteropServices

''' <summary>
''' Specifies the order in which events fire
''' </summary>
<Guid("1A60DD76-CCD0-4511-BB49-7C67363B303E")>
Public Enum enuEventPriority
    ''' <summary>
    ''' Lower number means higher priority; the six names share only two values, 0 and 1.
    ''' </summary>
    enuPriorityMin = 0
    enuPriorityHighest = 0
    enuPriority0 = 0
    enuPriorityNone = 1
    enuPriorityLowest = 1
    enuPriorityMax = 1
End Enum
