Imports System.Runtime.InteropServices

<Guid("2C38C253-BB0A-4F17-B3F0-922AE4570C23")>
Public Structure tScale
   Dim fOriginX As Single 'origin - x (inclusive)
   Dim fOriginY As Single 'origin - y (inclusive)
   ''' <summary>
   ''' With origin 10 and width 100, the scale covers x pixels 10 to 109.
   ''' </summary>
   Dim fWidth As Single 'actual width of scale in pixels (not inclusive)
   Dim fHeight As Single 'actual height of scale in pixels (not inclusive)
End Structure
