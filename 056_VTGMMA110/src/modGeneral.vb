' Holds shared constants: the trace file name, chart colours as VB colour values with red in the
' low byte, and FLT_FLOOR, the most negative finite Single.
Imports ZenveLor

Module modGeneral
    Public Const VBTRACETXTFILE As String = "GMMA.txt"

    Public Const DARKGREY As Integer = &H808080 '   RGB(128 128 128)
    Public Const DARKRED As Integer = &HFF&  '  RGB(255 0 0)
    Public Const BRIGHTRED As Integer = &H80FF& '  RGB(255 128 0)
    Public Const BRIGHTPURPLE As Integer = &HFF60E0      '  RGB(224 96 255)
    Public Const GREEN As Integer = &HC000&
    Public Const WHITE As Integer = &HFFFFFF    '  RGB(255 255 255)
    Public Const BLACK As Integer = &H0 '          RGB(0 0 0)

    Public Const FLT_FLOOR As Single = -3.4028235E+38F
End Module
