Imports Xunit
Imports ZenveLor
Imports ElroVan

''' <summary>The rules by which the client reads what the FIX server sends.</summary>
Public Class MessageTests

    Private Shared Function Received(ByVal sBody As String) As String
        Dim sMessage As String = sBody.Replace("|", Chr(1))
        sMessage = "8=FIX.4.2" & Chr(1) & "9=" & sMessage.Length & Chr(1) & sMessage
        Return sMessage & "10=" & Format(Text.Encoding.ASCII.GetBytes(sMessage).Sum(Function(b) CInt(b)) Mod 256, "000") & Chr(1)
    End Function

    <Fact>
    Public Sub AReceivedExecutionReportIsReadByItsTags()
        Dim oMsg As CMessage = CMessage.GetMsgObj("8", Received("35=8|34=7|49=SERVER|56=CLIENT|52=20240105-14:30:00|1=gx1001|11=T1|37=N5|39=A|150=0|32=40|151=60|31=99.5|"), True, False)

        Dim oReport As CMessage8_ExecutionReport = Assert.IsType(Of CMessage8_ExecutionReport)(oMsg)
        Assert.Equal(7, oReport.RcvdSeqNumber)
        ' Tag 1 is the account (upper-cased), not the checksum's 10.
        Assert.Equal("GX1001", oReport.Account())
        Assert.Equal("T1", oReport.OrderIDClient)
        Assert.Equal(40, oReport.QuantityFilled)
        Assert.Equal(60, oReport.QuantityRemaining)
        Assert.False(oReport.PosDuplicate)
        ' What a resend repeats: the body after the session header, without the checksum.
        Assert.Equal("1=gx1001|11=T1|37=N5|39=A|150=0|32=40|151=60|31=99.5|", oReport.MessageCustom.Replace(Chr(1), "|"))
        ' The client's order states by the status the server sends.
        Assert.Equal(IOrder.enuOrderEvent.enuOrderAcknowleged, CTranscendUtils.OrderEventFromString(oReport.OrderStatus))
        Assert.Equal(IOrder.enuOrderEvent.enuOrderCanceled, CTranscendUtils.OrderEventFromString("2"))
        Assert.Equal(IOrder.enuOrderEvent.enuOrderExecuted, CTranscendUtils.OrderEventFromString("5"))
    End Sub

    <Fact>
    Public Sub AnOrderIsSentWithItsSideTypeAndPrices()
        Dim oOrder As New CMessageD_OrderSingle(CMessage.enuSendTo.enuConnection, "0", "GX1001", "T1", "IBM", "US", "NYSE", "CS", Nothing, False, 0, 100,
                                                CTranscendUtils.OrderActionToString(IOrder.enuOrderAction.enuSellShort), CTranscendUtils.OrderTypeToChar(IOrder.enuOrderType.enuStopLimit),
                                                CTranscendUtils.OrderTIFToChar(IOrder.enuTimeInForce.enuDay), Now, 98.5, 99, "SMART", "", False, "", #1/5/2024 2:30:00 PM#, False)
        Dim sSent As String = oOrder.MessageCustom.Replace(Chr(1), "|")
        Assert.Contains("|54=5|", sSent)
        Assert.Contains("|40=4|44=98.5|99=99|", sSent)
        Assert.Contains("|59=0|60=20240105-14:30:00.000|76=SMART|", sSent)
        Assert.DoesNotContain("200=", sSent)
    End Sub

    ''' <summary>
    ''' An option fill is read on a machine whose culture writes dates day first and uses a decimal
    ''' comma: the expiry (200 and 205) stays 5 March and the fill price stays 2.5.
    ''' </summary>
    <Fact>
    Public Sub AnOptionFillIsReadTheSameUnderAnyCulture()
        Dim oCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim oReport As CMessage8_ExecutionReport = CMessage.GetMsgObj("8", Received("35=8|34=7|49=SERVER|56=CLIENT|52=20240105-14:30:00|1=gx1001|11=T1|37=N5|39=2|150=2|55=IBM|167=OPT|200=202403|205=5|201=1|202=95|32=1|151=0|31=2.5|"), True, False)
            Assert.Equal(#3/5/2024#, oReport.OptFutExpiration)
            Assert.Contains("240305C", oReport.Symbol)
            Assert.Equal(2.5, oReport.FillPrice)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = oCulture
        End Try
    End Sub
End Class
