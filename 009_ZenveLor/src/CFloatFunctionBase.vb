Option Strict On
Option Explicit On 


''' <summary>
''' Base class for all plottable functions
''' </summary>
''' <remarks></remarks>
Public MustInherit Class CFloatFunctionBase
    Inherits CPlottableBase

    ''' <summary>
    ''' Gets the data for the current function
    ''' </summary>
    ''' <param name="oDP">Reference to the data provider object</param>
    ''' <param name="oIndicators">Reference to an indicatorlib object containing the required native indicator implementations</param>
    ''' <param name="afData">Output array of floating point values</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride Function GetFloatData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afData() As Single) As Boolean

End Class
