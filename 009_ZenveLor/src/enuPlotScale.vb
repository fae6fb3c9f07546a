' Which scale a plot uses: custom (0), price (1) or volume (2).
Imports System.Runtime.InteropServices

<Guid("C416A32E-3254-4F90-A411-AAF1B153F067")>
Public Enum enuPlotScale
   enuPlotScaleCustom
   enuPlotScalePrice
   enuPlotScaleVolume
End Enum
