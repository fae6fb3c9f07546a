Imports System
Imports System.Runtime.InteropServices


''' <summary>
''' Purpose: Pattern power
''' </summary>
<Guid("05D3AA19-0653-4A30-9AB8-458C516A4F00")>
Public Enum enuPatternPower
    ''' <summary>
    ''' -1 defers to the toolbar setting, 0 turns patterns off, and 1 to 5 are the power levels.
    ''' </summary>
    enuPatternPowerToolbarDefined = -1 'pattern power set in the toolbar
    enuPatternPowerOff = 0 'source of these choices are same as toolbar
    enuPatternPower1 = 1
    enuPatternPower2 = 2
    enuPatternPower3 = 3
    enuPatternPower4 = 4
    enuPatternPower5 = 5
End Enum
