Imports System.Runtime.InteropServices

''' <summary>
''' Defines constants that can be used to specify pattern directions
''' </summary>
<Guid("0F24B273-6919-4C4E-A7C2-0F4F361F07EB")>
Public Enum enuPatternDirection
    ''' <summary>
    ''' All values are negative and fixed; the Long variants run -1 to -3 and the Short variants -4
    ''' to -6.
    ''' </summary>
    enuLongCurrent = -1 'current version of the same pattern long
    enuLongRecent = -2 'recent version of the same pattern long
    enuLongDistant = -3 'distant version of the same pattern long
    enuShortCurrent = -4 'current version of the same pattern short
    enuShortRecent = -5 'recent version of the same pattern short
    enuShortDistant = -6 'distant version of the same pattern short
    enuNone = -7 'no pattern
    enuBoth = -8 'keep the original pattern
End Enum
