' Chart graph modes for the drawing tools, plus None and Delete, numbered without gaps from 0 to
' 34 and mostly differing from enuDrawCommand's numbers.
Imports System.Runtime.InteropServices

<Guid("E5C59B35-82D7-46FE-BAF9-7B96CD3529E4")>
Public Enum enuPCDGraphMode
    enuGraphModeNone = 0
    enuGraphModeLine = 1
    enuGraphModeSupport = 2
    enuGraphModeSegment = 3
    enuGraphModeRay = 4
    enuGraphModeText = 5
    enuGraphModeAlert = 6
    enuGraphModeEights = 7

    ''' <summary>
    ''' The order here is LongSignal 8, ReinforcingLong 9, ShortSignal 10, ReinforcingShort 11.
    ''' enuDrawCommand instead puts Long and Short first, at 10 and 11.
    ''' </summary>
    enuGraphModeLongSignal = 8
    enuGraphModeReinforcingLongSignal
    enuGraphModeShortSignal
    enuGraphModeReinforcingShortSignal

    enuGraphModeFibonacciRetracement = 12
    enuGraphModeRewardRisk
    enuGraphModeDelete
    enuGraphModeFulcrum

    ''' <summary>
    ''' Implicit numbering continues, so Pitchfork is 16 here against 20 in enuDrawCommand, and
    ''' EightsAlert ends at 34. Inserting a member renumbers all that follow.
    ''' </summary>
    enuGraphModePitchfork
    enuGraphModeRegressionChannel
    enuGraphModeFibonacciArc
    enuGraphModeGannFan
    enuGraphModeTironeLevels
    enuGraphModeCycleLines
    enuGraphModeFibonacciExt
    enuGraphModeArc
    enuGraphModeEllipse
    enuGraphModeRectangle
    enuGraphModeParallelLines
    enuGraphModeVLine
    enuGraphModeArrow
    enuGraphModeTarget
    enuGraphModeInRange
    enuGraphModeOutRange
    enuGraphModeSineWave

    enuGraphModeSupResAlert
    enuGraphModeEightsAlert
End Enum
