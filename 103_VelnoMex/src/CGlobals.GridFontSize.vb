Option Strict Off
Option Explicit On

Partial Public Class CGlobals

    ''' <summary>
    ''' The point size of the grids' cell font: 089's options dialog loads it from the ini (8 when
    ''' unset) and sets it, 010's grid draws its cells and sizes its rows with it.
    ''' </summary>
    Public GridFontSize As Integer = 8
End Class
