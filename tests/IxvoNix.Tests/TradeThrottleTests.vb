Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' View > Trade Throttle from a first start (the shipped brokerage database: the paper broker's
''' default account of 100,000; no trade plan template yet), on the focus list's long signal.
''' </summary>
Public Class TradeThrottleTests

    ''' <summary>
    ''' ENTER Trades, longs only, on ACME's long signal (the analysis' all-strategies table) shows
    ''' the trades' window: 5% of the default account's 100,000 over ACME's last close (29.75) is
    ''' 168 shares. Submit places that order in the default account; nothing is logged as an error.
    ''' </summary>
    <Fact>
    Public Sub EnterTradesShowsAndSubmitsTheSignalsQuantityInTheDefaultAccount()
        Program.Main()
        Dim sErrors As String = LoggedErrors()
        goGlobals.gdbProfile.Execute("CREATE TABLE [FocusList_All Strategies_2_1] ([Symbol] TEXT(50), [Sig] LONG)")
        goGlobals.gdbProfile.Execute("INSERT INTO [FocusList_All Strategies_2_1] VALUES ('ACME', 1)")
        Dim oAccount As IAccount = goBrokerManager.DefaultBroker.DefaultAccount
        Assert.Equal("Paper Account", oAccount.AccountName)
        Converted().mnuViewTradeThrottleClick()
        Dim oThrottle As frmThrottleBase = Nothing
        Assert.True(WaitFor(Function()
                                oThrottle = OpenForms(Of frmThrottleBase)().FirstOrDefault(Function(f) f.Visible AndAlso f.GetType().Name = "frmTradeThrottle")
                                Return oThrottle IsNot Nothing
                            End Function), LoggedErrors())
        Try
            CType(Ctl(oThrottle, "trkLSRatio"), TrackBar).Value = 6
            Dim sShown As String = Nothing
            Dim oTimer As New Timer With {.Interval = 100}
            AddHandler oTimer.Tick, Sub()
                                        Dim oShown As Form = OpenForms(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.Modal)
                                        If oShown Is Nothing Then Exit Sub
                                        oTimer.Stop()
                                        ' (Another window, such as a message, is closed as it is.)
                                        sShown = oShown.Text
                                        If oShown.GetType().Name = "frmThrottleOrders" Then
                                            sShown &= ": " & Ctl(oShown, "lblAccountSource").Text
                                            CType(Ctl(oShown, "cmdSubmitOrders"), Button).PerformClick()
                                        End If
                                        oShown.Close()
                                    End Sub
            oTimer.Start()
            oThrottle.cmdTrade.PerformClick()
            oTimer.Dispose()
            Assert.Equal("Trade Throttle Trades: Paper Account", sShown)
            Dim colOrders As List(Of IOrder) = goBrokerManager.DefaultBroker.HistOrderCollection.Orders.Concat(goBrokerManager.DefaultBroker.OpenOrderCollection.Orders).ToList()
            Assert.Equal({"ACME 168 Paper Account"}, colOrders.Select(Function(o) o.Symbol & " " & o.Quantity & " " & o.AccountName).ToArray())
            Assert.Equal(sErrors, LoggedErrors())
        Finally
            oThrottle.Close()
            goGlobals.gdbProfile.Execute("DROP TABLE [FocusList_All Strategies_2_1]")
        End Try
    End Sub

End Class
