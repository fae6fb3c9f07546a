' Chooses what to recalculate; All (3) is SystemPlot (1) Or Refresh (2).
Imports System.Runtime.InteropServices

<Guid("8EDB91AD-021E-4216-8209-66C9E071F2FC")>
Public Enum enuRecalcChart
   enuRecalcChartSystemPlot = 1
   enuRecalcChartRefresh = 2
   enuRecalcChartAll = 3
End Enum
