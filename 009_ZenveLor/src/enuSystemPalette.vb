' Seven named palette colors indexed 0 (green) through 6 (blue), with dark grey at index 3.
Imports System.Runtime.InteropServices

<Guid("DD34C062-03F2-43FF-B94F-0EA41ADD0783")>
Public Enum enuSystemPalette
   enuSystemPaletteGreen
   enuSystemPaletteBrightPurple
   enuSystemPaletteDarkRed
   enuSystemPaletteDarkGrey 'RECOMMENDED FOR MOVING AVERAGES
   enuSystemPaletteBrightRed
   enuSystemPaletteWhite
   enuSystemPaletteBlue
End Enum
