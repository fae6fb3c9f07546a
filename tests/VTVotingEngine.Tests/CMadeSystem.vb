Imports ZenveLor

''' <summary>
''' A made system, MadeSys: three parameters, the middle one a string (a reference symbol, as a
''' plug-in system may ask for one). It gives no signals. The loader lists it from this test's own
''' file as from a plug-in file.
''' </summary>
Public Class CMadeSystem
    Inherits CSystemBase

    Public Sub New()
        InitializeDescription("Made System", "MadeSys", "Three parameters, the middle one a string")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        InitializeParameters(3, New String() {"Periods", "Reference Symbol", "Length"}, New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeString, enuParamType.enuParamTypeInteger}, New Single() {10, 0, 5})
    End Sub

    Public Overrides Sub CreatePlot(oDP As CNSDPBase, oSignals As CSignalsBase, oIndicators As CIndicatorLibBase, oPlot As CSystemPlotBase)
    End Sub

    Public Overrides Sub CreateSignals(lStartRec As Integer, lEndRec As Integer, oDP As CNSDPBase, oSignals As CSignalsBase, oIndicators As CIndicatorLibBase)
    End Sub
End Class
