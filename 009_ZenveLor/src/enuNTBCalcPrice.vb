Imports System.Runtime.InteropServices

''' <summary>
''' Specifies the price that should be used for Next-Time Boundary calculations
''' </summary>
<Guid("B2B67013-60AF-4EEA-AEF4-84DAF43DF84C")>
Public Enum enuNTBCalcPrice
    enuInvalid = 0          'Use default, persisted setting
    ''' <summary>
    ''' Close is 1, HighLow 2 and OpenHighLowClose 3; zero never names a price.
    ''' </summary>
    enuClose
    enuHighLow
    enuOpenHighLowClose
End Enum
