' Holds the trace text file name as a public constant.
Option Strict On
Option Explicit On

Module modGeneral
    Public Const VBTRACETXTFILE As String = "IchiCloud.txt"

End Module
