' Pairs a plot type and ProgID with its plottable object and the chart zone it draws in.
Imports System.Runtime.InteropServices

<Guid("3C3E76BF-A1F6-43D3-87B4-1261332BDD25")> _
Public Structure TypePlotTemplate
    Dim nType As enuPlotType
    <MarshalAs(UnmanagedType.BStr)> Dim sProgID As String
    Dim oPlottable As IZalviRo
    Dim nPlotarea As enuPCDChartZone

End Structure
