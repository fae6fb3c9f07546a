Imports Xunit
Imports SWLiveBase
Imports SyvaNo

''' <summary>The Elite trade server client of the brokerage engine against the stand-in server.</summary>
Public Class EliteBrokerTests

    ''' <summary>
    ''' The client logs in, the engine hears of the connection, an account is opened with its
    ''' deposit as equity and buying power, and an order is accepted under a server number.
    ''' </summary>
    <Fact>
    Public Sub ClientLogsInOpensAnAccountAndPlacesAnOrder()
        NewBrokerageDB()
        Dim oServer = EliteBrokerServer.Program.Start(18741)
        Dim abRelayed As New List(Of Boolean)
        Dim oAPI As New CSWLiveTradeServerAPI(Sub(b) abRelayed.Add(b), Nothing)
        Try
            Assert.True(oAPI.Connect("net.tcp://127.0.0.1:18741/EliteBroker", "trader", "secret"))
            Assert.True(oAPI.Connected)
            Assert.Equal({True}, abRelayed.ToArray())

            Dim oAccount As New ISWLiveEliteAccount With {.CurrentEquity = 10000}
            Assert.True(oAPI.CreateAccount(oAccount))
            Assert.True(oAccount.ID > 0)
            Assert.Equal(10000.0, oAccount.CurrentBP)
            Assert.True(oAPI.GetAccounts())

            Dim oOrder As New ISWLiveEliteOrder
            Assert.True(oAPI.PlaceOrder(oOrder))
            Assert.NotEqual(0L, oOrder.ID)
            Assert.NotEqual(oAccount.ID, oOrder.ID)

            Assert.False(oAPI.DeleteAccount(oAccount.ID + 1000))
        Finally
            ' Under Mono a duplex channel's Close never completes (its receive loop doesn't signal
            ' it), so Disconnect ends in a TimeoutException after a minute.
            Try
                oAPI.Disconnect()
            Catch ex As TimeoutException
            End Try
            oServer.Abort()
        End Try
    End Sub

End Class
