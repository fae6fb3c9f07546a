Imports System.Runtime.InteropServices

<Guid("604D5A99-7498-4DB5-9D65-AF6F90D7CEE0")>
Public Enum enuLineFlags As Short
    ''' <summary>
    ''' Stored as Short; B and BF are fixed values and must keep their numbers.
    ''' </summary>
    Line = 0 'a plain line, neither box nor filled box (010's controls draw with it)
    B = 22
    BF = 38
End Enum
