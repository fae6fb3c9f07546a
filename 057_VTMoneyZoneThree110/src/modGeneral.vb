' Declares one Public constant holding a text file name, usable from code anywhere in this
' project.
#Region "Imports"

#End Region

Module modGeneral

#Region "Constants"

    Public Const VBTRACETXTFILE As String = "MoneyZone3.txt"

#End Region

End Module
