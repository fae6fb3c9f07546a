''' <summary>
''' Names the trace text file as a public constant usable by any module.
''' </summary>
Module modGeneral

    Public Const VBTRACETXTFILE As String = "RTStocksStrategy.txt"

End Module
