''' <summary>
''' This constant is Public, unlike modMain's Friend constants.
''' </summary>
Module modGeneral
    '
    ' This module is used to define any information that should be accessed
    ' throughout the framework.
    '

    Public Const VBTRACETXTFILE As String = "TopGunTraining.txt" ' name of tracefile

End Module
