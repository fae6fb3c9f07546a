' Derives an indicator line that is just each bar's close, handed back as one array for both the
' long and short sides; its plot draws nothing.
Imports ZenveLor

''' <summary>
''' The made plug-in indicator: MadeLine (library 4242, a library nobody is licensed for), the
''' close of each bar.
''' </summary>
Public Class CMadeLine
    Inherits CIndicatorBase

    Public Const LIBRARY_ID As Integer = 4242

    Public Sub New()
        InitializeDescription(LIBRARY_ID, "MadeLine", "MADE", "The close of each bar (a made plug-in)")
        InitializeDisplaySettings(1)
    End Sub

    Public Overrides Function GetEntryFilterData(oDP As CNSDPBase, oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        ' Sized to one value per record: NumRec 3 gives indices 0 to 2, and NumRec 0 gives an
        ' empty array.
        ReDim afLongIndicator(oDP.NumRec - 1)
        For i As Integer = 0 To oDP.NumRec - 1
            afLongIndicator(i) = oDP.Close(i)
        Next
        ' Both sides share the same array, and bSeperateArrays is False to mark a single line.
        afShortIndicator = afLongIndicator
        bSeperateArrays = False
        Return True
    End Function

    Public Overrides Sub Plot(oDP As CNSDPBase, oIndicators As CIndicatorLibBase, oPlot As CSystemPlotExBase, oSignals As CVoteLineBase)
    End Sub
End Class
