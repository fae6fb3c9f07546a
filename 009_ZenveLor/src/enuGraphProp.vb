' Graph property numbers counting up by one from -9999 to -9992, far below the positive property
' numbers of enuFulcrumProp and enuOutRangeProp.
Imports System.Runtime.InteropServices

<Guid("4FD854ED-6AD1-4EBD-8D1C-1570FD41F5C2")>
Public Enum enuGraphProp

    enuGraphPropChartZone = -9999
    enuGraphPropDataPeriod = enuGraphPropChartZone + 1
    enuGraphPropDataCompression = enuGraphPropDataPeriod + 1
    enuGraphType = enuGraphPropDataCompression + 1
    enuGraphActive = enuGraphType + 1
    enuGraphPoints = enuGraphActive + 1
    enuGraphTPExchange = enuGraphPoints + 1
    enuGraphPropShowAcrossAllTimeframes = enuGraphTPExchange + 1

End Enum
