Imports System
Imports System.Runtime.InteropServices


<Guid("14B71C48-4FAA-494E-9317-13D9FC2AEECF")>
Public Enum enuKeyMasks
    ''' <summary>
    ''' Each mask is a distinct bit, so masks combine with Or: Shift plus Ctrl is 3.
    ''' </summary>
    enuNoMask = 0 'no key held (010's controls test clicks for it)
    enuShiftMask = 1
    enuCtrlMask = 2
    enuAltMask = 4
End Enum
