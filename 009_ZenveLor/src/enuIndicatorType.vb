' Indicator categories numbered 0 to 8; zero, Unknown, is also what an unset variable of this type
' holds.
Imports System
Imports System.Runtime.InteropServices


''' <summary>
''' Specifies the different indicator types.
''' </summary>
<Guid("2E06A01D-BF5F-4C80-BC6F-1C38769228C8")>
Public Enum enuIndicatorType
    enuIndicatorTypeUnknown = 0
    enuIndicatorTypePriceBased = 1
    enuIndicatorTypePriceEnvelope = 2
    enuIndicatorTypeZeroBased = 3
    enuIndicatorTypeOscillator = 4
    enuIndicatorTypeLevel = 5
    enuIndicatorTypeAccumulation = 6
    enuIndicatorTypeCustomFilter = 7
    enuIndicatorTypeVolumeBased = 8
End Enum
