Imports System
Imports System.Runtime.InteropServices


''' <summary>
''' Identifies which mouse button is used.
''' </summary>
<Guid("221899FD-18EE-4459-BB31-B7957D02CF1D")>
Public Enum enuMouseButtons
    ''' <summary>
    ''' Each button is a distinct bit, so buttons combine with Or: left plus right is 3.
    ''' </summary>
    enuNoButton = 0 'no button held (010's controls test mouse moves for it)
    enuLeftButton = 1
    enuRightButton = 2
    enuMiddleButton = 4
End Enum
