Option Strict Off
Option Explicit On

''' <summary>
''' The charts' GDI+ drawing surface. ReverseColor gives a GDI+ ARGB colour in the pictures' OLE
''' order (red in the low byte), as CUtility.ReverseColor does; the drawing settings of 024 take
''' their default colours from it.
''' </summary>
Partial Public Class CGDIPlus

    Public Shared Function ReverseColor(ByVal nColor As Integer) As Integer
        Return CUtility.ReverseColor(nColor)
    End Function

End Class
