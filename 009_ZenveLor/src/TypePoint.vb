' Holds one point as two Double coordinates, dX and dY.
Imports System.Runtime.InteropServices

<Guid("081C379A-8DA2-49E4-A262-4699A2AA3249")> _
Public Structure TypePoint
    Dim dX As Double
    Dim dY As Double
End Structure
