''' <summary>Keys and small helpers shared by the trade plan classes.</summary>
Public Class CTradePlanUtils

    ''' <summary>
    ''' The key of a plan or a throttle trade: broker;account;symbol;country;exchange;type, the
    ''' same form 103's CPrivoTraMethodBase.CreateKey builds for the throttle's trades.
    ''' </summary>
    Public Shared Function CreateKey(ByVal sBroker As String, ByVal sAccount As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String
        Return sBroker & ";" & sAccount & ";" & sSymbol & ";" & sCountry & ";" & sExchange & ";" & CInt(nSymbolType)
    End Function

    ''' <summary>The price an offset gives from a base price (points, percent or pips).</summary>
    Friend Shared Function OffsetPrice(ByVal dBase As Double, ByVal dOffset As Double, ByVal nUnit As IOrder.enuOffsetUnit, ByVal bAbove As Boolean) As Double
        Dim dAmount As Double
        Select Case nUnit
            Case IOrder.enuOffsetUnit.enuOffsetUnitPercent
                dAmount = dBase * dOffset / 100.0
            Case IOrder.enuOffsetUnit.enuOffsetUnitPip
                dAmount = dOffset * 0.0001
            Case Else
                dAmount = dOffset
        End Select
        Return If(bAbove, dBase + dAmount, dBase - dAmount)
    End Function

    Friend Shared Function IsAbove(ByVal nDirection As IOrder.enuOffsetDirection) As Boolean
        Select Case nDirection
            Case IOrder.enuOffsetDirection.enuAboveClose, IOrder.enuOffsetDirection.enuAboveHigh, IOrder.enuOffsetDirection.enuAbovePriorFill,
                 IOrder.enuOffsetDirection.enuAboveClosePrior, IOrder.enuOffsetDirection.enuAboveHighPrior, IOrder.enuOffsetDirection.enuAboveOpen
                Return True
        End Select
        Return False
    End Function

    Friend Shared Function IsBuy(ByVal nAction As IOrder.enuOrderAction) As Boolean
        Return nAction = IOrder.enuOrderAction.enuBuy OrElse nAction = IOrder.enuOrderAction.enuCover
    End Function

    Friend Shared Function DateOrZero(ByVal dValue As Double) As Date
        Return Date.FromOADate(dValue)
    End Function

End Class
