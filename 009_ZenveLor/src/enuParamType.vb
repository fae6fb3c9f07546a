Imports System.Runtime.InteropServices

<Guid("26CE145F-5240-4B72-959E-1F5A7CE2A3AE")>
Public Enum enuParamType
    ''' <summary>
    ''' Numbered by position from 0, so the order of these lines sets the values.
    ''' </summary>
    enuParamTypeFloat
    enuParamTypeInteger
    enuParamTypeBoolean
    enuParamTypeString
    enuParamTypeEnum
    enuParamTypePeriod
    enuParamTypePlot
    ''' <summary>A timeframe chosen as a parameter (084's systems block keeps no setting for it).</summary>
    enuParamTypeTimeframe
End Enum
