Imports System
Imports System.Runtime.InteropServices


''' <summary>
''' Purpose: Defines various mouse pointer shapes. This is equivalent to
''' ActiveX.enuMousePointers which was not accessible by SDKs, so we
''' create a copy of the enuMousePointers enumeration here.
''' </summary>
<Guid("CB1A4C99-8170-45B7-81E0-9BBA23FB2BAB")>
Public Enum enuMousePointers
    ''' <summary>
    ''' Listed out of numeric order, but the values are explicit; they cover 0 to 15 plus 99 and
    ''' must stay equal to ActiveX.enuMousePointers.
    ''' </summary>
    enuArrow = 1
    enuArrowHourGlass = 13
    enuArrowQuestion = 14
    enuCrossHair = 2
    enuCustom = 99
    enuDefault = 0
    enuHourGlass = 11
    enuIBeam = 3
    enuIconPointer = 4
    enuNoDrop = 12
    enuSizeAll = 15
    enuSizeNESW = 6
    enuSizeNS = 7
    enuSizeNWSE = 8
    enuSizePointer = 5
    enuSizeWE = 9
    enuUpArrow = 10
End Enum
