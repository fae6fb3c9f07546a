' Kinds of objects a chart can hold, from text and lines through signals, curves and analysis
' drawings, numbered without gaps from 0 to 35 with 0 for anything else.
Imports System
Imports System.Runtime.InteropServices


''' <summary>
''' Identifies various graphs and graph-based objects.
''' </summary>
<Guid("4A028F08-2DA5-482D-B0EE-E24925202792")>
Public Enum enuGraphType

    enuGraphTypeOther = 0
    enuGraphTypeText = 1
    enuGraphTypeLine = 2
    enuGraphTypeSegment = 3
    enuGraphTypeRay = 4
    enuGraphTypeSupport = 5
    enuGraphTypeSystem = 6
    enuGraphTypeEights = 7

    enuGraphTypeAlert = 8
    enuGraphTypeSignalsArray = 9
    enuGraphTypeSignal = 10

    enuGraphTypeZigZag = 11
    enuGraphTypeFibonacciRetracement = 12
    enuGraphTypeRewardRisk = 13
    enuGraphTypePatternAssistant = 14
    enuGraphTypeChart = 15
    enuGraphTypeEquityCurve = 16
    enuGraphTypeFulcrum = 17
    enuGraphTypeStrategyFinderCurve = 18

    ''' <summary>
    ''' From here the numbers only partly match enuDrawCommand: Pitchfork is 19 here but 20 there,
    ''' while FibonacciArc through FibonacciExt (21 to 25) agree, so a plain cast between the two
    ''' enums is no mapping.
    ''' </summary>
    enuGraphTypePitchfork = 19
    enuGraphTypeRegressionChannel = 20
    enuGraphTypeFibonacciArc = 21
    enuGraphTypeGannFan = 22
    enuGraphTypeTironeLevels = 23
    enuGraphTypeCycleLines = 24
    enuGraphTypeFibonacciExt = 25
    enuGraphTypeRectangle = 26
    enuGraphTypeEllipse = 27
    enuGraphTypeArc = 28
    enuGraphTypeParallelLines = 29

    ''' <summary>
    ''' Arrow and VLine hold 30 and 31, the reverse of enuDrawCommand's 31 and 30.
    ''' </summary>
    enuGraphTypeArrow = 30
    enuGraphTypeVLine = 31
    enuGraphTypeTarget = 32
    enuGraphTypeInsideRange = 33
    enuGraphTypeOutsideRange = 34

    enuGraphTypeSineWave = 35

End Enum
