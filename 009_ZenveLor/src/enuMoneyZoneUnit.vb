Imports System
Imports System.Runtime.InteropServices


<Guid("C1D2046B-06DA-4BE0-ACDC-B6035ACD8CDD")>
Public Enum enuMoneyZoneUnit
    ''' <summary>
    ''' Zero means no unit; the other three are explicit and must keep their numbers.
    ''' </summary>
    enuMoneyZoneUnitNone = 0
    enuMoneyZoneUnitTicksPerIncrement = 1
    enuMoneyZoneUnitPointsPerIncrement = 2
    enuMoneyZoneUnitIncrements = 3 ' number of points, rather than number of ticks/points per increment
End Enum
