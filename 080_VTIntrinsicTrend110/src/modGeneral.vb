' Holds the trace text file name as a public constant.
Option Strict Off
Option Explicit On

Module modGeneral

    Public Const VBTRACETXTFILE As String = "IntrinsicTrend.txt"

End Module
