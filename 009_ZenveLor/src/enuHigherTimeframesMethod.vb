Imports System
Imports System.Runtime.InteropServices


''' <summary>
''' Specifies the higher timeframe aggregation method
''' </summary>
<Guid("A5C3FE7B-2CEF-49D5-B80E-F019C4F316B7")>
Public Enum enuHigherTimeframesMethod
    ''' <summary>
    ''' Zero marks that no method was chosen; Align is 1, UsePreviousBar 2 and UseCurrentBar 3.
    ''' </summary>
    enuInvalid = 0
    enuAlign
    enuUsePreviousBar
    enuUseCurrentBar
End Enum
