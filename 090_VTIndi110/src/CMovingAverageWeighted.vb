' Declares only one private parameter index, the price field at slot 0.
Imports ZenveLor

Public MustInherit Class CMovingAverageWeighted
    Inherits CIndicatorBase

    Private Const mnPARAM_PRICEFIELD As Integer = 0

End Class
