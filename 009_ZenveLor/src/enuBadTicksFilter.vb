' Numbering starts at 1, so enuNone is 1 and enuOT2008 is 4, while 0 is unnamed.
Imports System.Runtime.InteropServices

<Guid("5D3CC3D6-14FD-42A5-B5D1-D8E79F5E9762")> _
Public Enum enuBadTicksFilter
    enuNone = 1
    enuDefault
    enuVT7
    enuOT2008
End Enum
