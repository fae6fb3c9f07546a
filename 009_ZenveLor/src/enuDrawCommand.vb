Imports System.Runtime.InteropServices

''' <summary>
''' Defines enumeration values for drawing modes
''' </summary>
<Guid("B47DEBCF-23EB-41CF-87FF-383AFF426554")>
Public Enum enuDrawCommand
    ''' <summary>
    ''' Values are fixed, not positional; a stored or shared value must keep its meaning, so a new
    ''' tool takes the next number after 37.
    ''' </summary>
    enuDrawPointer = 0                                      ' Default mode in which mouse clicks do not cause a drawing to be added
    ''' <summary>
    ''' Deprecated members stay so that older saved values still resolve to a name.
    ''' </summary>
    enuDrawSupport = 1                                      ' DEPRECATED: Creates a support line
    enuDrawRay = 2
    ''' <summary>
    ''' enuDrawLine is 3 here but 1 in enuPCDGraphMode and 2 in enuGraphType, so convert between
    ''' them by name, not by value.
    ''' </summary>
    enuDrawLine = 3
    enuDrawSegment = 4
    enuDrawAlert = 5                                        ' DEPRECATED: Drawing for first Support/Resistance alert tool. This is replaced by enuDrawSupResAlert
    enuDrawEights = 6                                       ' DEPRECATED: Drawing for first 888/1010 tool. This is replaced by enuDrawEightsAlert
    enuDrawFibonacciRetracement = 7
    enuDrawRewardRisk = 8
    enuDrawText = 9
    enuDrawLongSignal = 10
    enuDrawShortSignal = 11
    enuDrawReinforcingLongSignal = 12
    enuDrawReinforcingShortSignal = 13
    enuDrawDelete = 14
    enuDrawPriceMagnet = 15
    enuDrawProp = 16
    enuDrawPublish = 17
    enuDrawFulcrum = 18
    enuRegressionChannel = 19
    enuPitchfork = 20
    enuFibonacciArc = 21
    enuGannFan = 22
    enuTironeLevels = 23
    enuDrawCycleLines = 24
    enuDrawFibonacciExt = 25
    enuDrawArc = 26
    enuDrawEllipse = 27
    enuDrawRectangle = 28
    enuDrawParallelLines = 29
    enuDrawVLine = 30
    enuDrawArrow = 31
    enuDrawTarget = 32
    enuDrawInRange = 33
    enuDrawOutRange = 34
    enuDrawSineWave = 35
    enuDrawSupResAlert = 36
    enuDrawEightsAlert = 37
    enuDrawTrendlineAlert = 38                              ' A trend line with an alert on its crossing
End Enum
