Imports System.Windows.Forms
Imports Xunit
Imports ZenveLor
Imports VTBrokerageUI110

''' <summary>The paper broker's window as the program opens it (View > Brokerage): an account added, an order placed and filled.</summary>
Public Class PortfolioWindowTests

    Private Shared Function Ctl(ByVal oForm As Form, ByVal sName As String) As Control
        Return oForm.Controls.Find(sName, True).Single()
    End Function

    ''' <summary>The next TForm that opens (a dialog waits in its own message loop) is filled in by fnFill.</summary>
    Private Shared Sub WhenShown(Of TForm As Form)(ByVal fnFill As Action(Of TForm))
        Dim oTimer As New Timer With {.Interval = 50}
        AddHandler oTimer.Tick, Sub()
                                    Dim oForm As TForm = Application.OpenForms.OfType(Of TForm)().FirstOrDefault(Function(f) f.Visible)
                                    If oForm Is Nothing Then Exit Sub
                                    oTimer.Dispose()
                                    fnFill(oForm)
                                End Sub
        oTimer.Start()
    End Sub

    <Fact>
    Public Sub AnAccountAddedAndAnOrderPlacedInThePortfolioWindowFillOnTheNextTrade()
        Dim oDB As DAO.Database = NewBrokerageDB()
        Dim oMarket As New CMadeMarket
        oMarket.AddStock("ACME", 20, 21, 22)
        Dim oClient As IBrokerClient = PaperTradingTests.ConnectedPaperBroker(oDB, oMarket)

        ' Accounts: Add Account, its name, number and opening balance (the dialog's commissions), OK.
        oClient.ShowAccountInfo()
        Dim oWindow As frmBrokerManager = Application.OpenForms.OfType(Of frmBrokerManager)().Single()
        WhenShown(Of frmAccountSetup)(Sub(f)
                                          Ctl(f, "txtAccountName").Text = "Practice"
                                          Ctl(f, "txtAccountNumber").Text = "P1"
                                          Ctl(f, "txtOpeningBalance").Text = "50000"
                                          CType(Ctl(f, "cmdOk"), Button).PerformClick()
                                      End Sub)
        CType(Ctl(oWindow, "cmdAddAccount"), Button).PerformClick()
        Assert.Equal("Practice", oClient.DefaultAccount.AccountName)
        Assert.Equal(50000.0, oClient.AccountCollection.Account("Practice").CurrentCash)

        ' Open Orders: Place Order, a market buy of 100 ACME, OK; the market is still closed.
        oClient.ShowOrderInfo()
        WhenShown(Of frmOrderSetup)(Sub(f)
                                        Ctl(f, "txtSymbol").Text = "ACME"
                                        Ctl(f, "txtQuantity").Text = "100"
                                        CType(Ctl(f, "cmdOk"), Button).PerformClick()
                                    End Sub)
        CType(Ctl(oWindow, "cmdPlaceOrder"), Button).PerformClick()
        Assert.Equal(1, oClient.OpenOrderCollection.NumOrders)

        oMarket.DataManager.Tick("ACME", 23, oMarket.Opening.AddMinutes(1))

        Assert.Equal(0, oClient.OpenOrderCollection.NumOrders)
        Dim oPosition As IPositionManager = oClient.OpenPositionCollection.Position("Practice", "ACME", "US", "NYSE", enuSymbolType.enuSymbolTypeStock)
        Assert.Equal(100.0F, oPosition.Positions(0).AggregateQuantity)
        Assert.Equal(23.0, oPosition.Positions(0).EntryPrice)
        ' 0.01 a share, at least 1: the dialog's stock commission.
        Assert.Equal(50000.0 - 100 * 23.0 - 1, oClient.AccountCollection.Account("Practice").CurrentCash, 6)
        oWindow.Close()
        Assert.Equal("", ErrorLog())
    End Sub

End Class
