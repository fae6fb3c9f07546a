' Calculation kinds are numbered from 1, with each next member adding one: Volatility is 1 and
' DynamicTarget is 12. The value 0 names no member.
Imports System.Runtime.InteropServices

<Guid("8F4A0678-EC8F-414C-BDA6-C2240C1989EE")> _
Public Enum enuDPCalculationType
    enuDPCalculationTypeVolatility = 1
    enuDPCalculationTypeTrendLines
    enuDPCalculationTypePivotPoints
    enuDPCalculationTypeMedian
    enuDPCalculationTypeSimpleMovAvg
    enuDPCalculationTypeCOTNetLongData
    enuDPCalculationTypePointAndFigure
    enuDPCalculationSWLevels
    enuDPCalculationEquityCurve
    enuDPCalculationOptionPLCurve
    enuDPCalculationWildersPivots
    enuDPCalculationDynamicTarget
End Enum
