' Declares only private parameter indices: the price field at slot 0, three fast periods at slots
' 1 to 3 and three slow periods at 4 to 6.
Imports ZenveLor

Public MustInherit Class CMovingAverageFixed
    Inherits CIndicatorBase
    Private Const mnPARAM_PRICEFIELD As Integer = 0
    Private Const mnPARAM_F_A_PERIODS As Integer = 1
    Private Const mnPARAM_F_B_PERIODS As Integer = 2
    Private Const mnPARAM_F_C_PERIODS As Integer = 3
    Private Const mnPARAM_S_A_PERIODS As Integer = 4
    Private Const mnPARAM_S_B_PERIODS As Integer = 5
    Private Const mnPARAM_S_C_PERIODS As Integer = 6

End Class
