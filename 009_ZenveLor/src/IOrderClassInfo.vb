' Declares the class settings of one order leg: leg ID, an IOrder.enuOrderClass, option
' expiration, in-the-money flag, offset amount, roll and contract, quantity percent, and long and
' leg flags.
Option Explicit On
Option Strict On

Public Interface IOrderClassInfo
    Property LegID() As Integer
    Property OrderClass() As IOrder.enuOrderClass
    Property OptionExpiration() As Integer
    Property OptionITM() As Boolean
    Property OptionOffsetAmount() As Single
    Property OptionRoll() As Integer
    Property OptionContract() As IOption
    Property QuantityPercent() As Single
    Property IsLong() As Boolean
    Property IsLeg() As Boolean
End Interface
