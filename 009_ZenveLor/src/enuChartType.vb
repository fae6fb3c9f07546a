' Bar is 0, Candle is 1, Line is 2 and Auto is 3.
Imports System.Runtime.InteropServices
<Guid("0594AB1E-D3D8-43EA-B6EA-CCE21D1EEE43")> _
Public Enum enuChartType
    enuChartTypeBar
    enuChartTypeCandle
    enuChartTypeLine
    enuChartTypeAuto
End Enum
