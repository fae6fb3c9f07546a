Imports System
Imports System.Runtime.InteropServices


''' <summary>
''' Specifies time for which Money Zones should be calculated or looked up
''' </summary>
<Guid("F9246235-ADEB-4700-AB89-EFBFF4251D0B")>
Public Enum enuMoneyZoneHistorical
    ''' <summary>
    ''' Zero is a real choice here, so an unset variable means Historical.
    ''' </summary>
    enuHistorical = 0
    enuCurrent
    enuAll
End Enum
