''' <summary>
''' Holds the product database file name, with a leading separator.
''' </summary>
Module modMain

    Friend Const PRODUCTMDB As String = "\VelmeVik.vtd"

End Module
