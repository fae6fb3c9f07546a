' Shape fill modes; zero, the default value, matches neither member.
Imports System
Imports System.Runtime.InteropServices


<Guid("23143D67-ADAF-4553-A69C-D53649008BE4")>
Public Enum enuFillStyle
    enuFillStyleTransparent = 1
    enuFillStyleOpaque = 2
End Enum
