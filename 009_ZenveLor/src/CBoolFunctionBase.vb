' Abstract base for plottable functions that produce one Boolean value per data record from a data
' source, an indicator library and long and short score arrays.
Option Strict Off
Option Explicit On


Public MustInherit Class CBoolFunctionBase
    Inherits CPlottableBase

    ''' <summary>
    ''' abData is passed ByRef, so an implementation may allocate or replace the caller's array.
    ''' </summary>
    Public MustOverride Function GetBooleanData(ByVal oDP As CNSDPBase, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oIndicators As CIndicatorLibBase, ByVal anLongScore() As Short, ByVal anShortScore() As Short, ByRef abData() As Boolean) As Boolean

    Public MustOverride Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongScore() As Short, ByVal anShortScore() As Short)

End Class
