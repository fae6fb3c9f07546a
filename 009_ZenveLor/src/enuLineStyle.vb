Imports System
Imports System.Runtime.InteropServices


''' <summary>
''' Specifies styles such as ActiveX.colors.vtbLineStyleSolid, ActiveX.colors.vtbLineStyleDash, etc. 
''' </summary>
<Guid("96DAF772-F61D-40DB-832E-463D17395B45")>
Public Enum enuLineStyle
    ''' <summary>
    ''' First and Last alias Solid (0) and DashDotDot (4); a new style must move enuLineStyleLast.
    ''' </summary>
    enuLineStyleFirst = 0
    enuLineStyleSolid = 0
    enuLineStyleDash = 1
    enuLineStyleDot = 2
    enuLineStyleDashDot = 3
    enuLineStyleDashDotDot = 4
    enuLineStyleLast = 4
    ''' <summary>No line is drawn (the money zone chart's outlines).</summary>
    enuLSTransparent = 5
End Enum
