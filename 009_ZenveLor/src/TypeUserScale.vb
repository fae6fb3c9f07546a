' Keeps a developer scale and a user scale side by side, along with usage and log flags and a
' chart zone.
Imports System.Runtime.InteropServices

<Guid("66E6F625-3E42-42AC-859D-020CE1B770B1")> _
Public Structure TypeUserScale
    Dim tDevScale As tScale
    Dim tUserScale As tScale
    Dim bUsed As Boolean
    Dim bLogScale As Boolean
    Dim nChartZone As enuPCDChartZone
    Dim bUseThisScale As Boolean
End Structure
