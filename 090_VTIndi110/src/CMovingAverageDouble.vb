' Declares only private parameter indices: price field 0, fast periods 1, slow periods 2.
Imports ZenveLor

Public MustInherit Class CMovingAverageDouble
    Inherits CIndicatorBase
    Private Const mnPARAM_PRICEFIELD As Integer = 0
    Private Const mnPARAM_F_PERIODS As Integer = 1
    Private Const mnPARAM_S_PERIODS As Integer = 2

End Class
