Imports System.Globalization

''' <summary>
''' An order read back from the text its CreateMsg writes (as the Xe order message and a
''' position's order legs carry it): 23 fixed fields, 4 a fill, DateReceived and Fees, 2 a fill,
''' then the ID being cancelled, the broker's ID, the position's historical ID, the delayed last
''' price and whether field 20 was the real-time price.
''' </summary>
Partial Public Class CGXTOrder
    Public Sub New(ByVal sOrderData As String)
        Dim asFields() As String = sOrderData.Split(";"c)
        Dim nFill As Integer, nIndex As Integer

        msAccountNumber = asFields(0)
        msOrderID = asFields(1)
        msSymbol = asFields(2)
        msCountry = asFields(3)
        msExchange = asFields(4)
        msSecurityType = asFields(5)
        mdOptFutExpiration = Date.Parse(asFields(6), goUSCulture)
        mbOptCall = CBool(asFields(7))
        mdOptStrikePrice = Double.Parse(asFields(8), goUSCulture)
        mnOrderQuantity = CInt(asFields(9))
        msOrderDirection = asFields(10)
        msOrderType = CChar(asFields(11) & " ")
        msTIF = CChar(asFields(12) & " ")
        mdGoodTillDate = Date.Parse(asFields(13), goUSCulture)
        mdLimitPrice = Double.Parse(asFields(14), goUSCulture)
        mdStopPrice = Double.Parse(asFields(15), goUSCulture)
        msOrderRoute = asFields(16)
        msUTCTransactionTime = asFields(17)
        mdCommission = Double.Parse(asFields(18), goUSCulture)
        msOrderStatus = CChar(asFields(20) & " ")
        msOrderMsg = asFields(21)
        ResetExecutionReports()
        nIndex = 23
        For nFill = 1 To CInt(asFields(22))
            AddExecutionReport(CInt(asFields(nIndex)), Double.Parse(asFields(nIndex + 1), goUSCulture), asFields(nIndex + 3), Double.Parse(asFields(nIndex + 2), goUSCulture))
            nIndex += 4
        Next nFill
        mdReceived = Date.Parse(asFields(nIndex), goUSCulture)
        mdFees = Double.Parse(asFields(nIndex + 1), goUSCulture)
        nIndex += 2
        For nFill = 0 To mnNumFills - 1
            madCommissions(nFill) = Double.Parse(asFields(nIndex), goUSCulture)
            madFees(nFill) = Double.Parse(asFields(nIndex + 1), goUSCulture)
            nIndex += 2
        Next nFill
        msOrderIDToCancel = asFields(nIndex)
        msOrderIDNEXA = asFields(nIndex + 1)
        msPositionHistoricalID = asFields(nIndex + 2)
        mdLastPriceDelayed = Double.Parse(asFields(nIndex + 3), goUSCulture)
        If CBool(asFields(nIndex + 4)) Then
            mdLastPriceRT = Double.Parse(asFields(19), goUSCulture)
        Else
            mdLastPriceDelayed = Double.Parse(asFields(19), goUSCulture)
        End If
    End Sub
End Class
