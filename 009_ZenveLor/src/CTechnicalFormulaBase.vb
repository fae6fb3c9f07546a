''' <summary>
''' Declares one abstract Evaluate over a record range that returns a Boolean and carries a ByRef
''' error flag.
''' </summary>
Public MustInherit Class CTechnicalFormulaBase
    Public MustOverride Function Evaluate(ByVal oDP As CNSDPBase, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oIndicators As CIndicatorLibBase, ByRef bVBAErrors As Boolean) As Boolean
End Class
