' Drives the brokerage window frmBrokerManager through its public notification methods, using
' accounts and positions built in memory, and then reads back its combo box, grids and buttons.
' Each test first makes a fresh database folder. It then initializes the form with a made broker
' client that answers "Paper" as its broker and True as paper based. After showing the form it
' pumps messages with Application.DoEvents, so the form handles what it was sent before the
' asserts read it. Each test checks that the error log stayed empty and shuts the form down.
Imports System.Windows.Forms
Imports Xunit
Imports ZenveLor
Imports SyvaNo
Imports VTBrokerageUI110
Imports C1.Win.C1TrueDBGrid

''' <summary>The Portfolio window as the paper broker fills it: its accounts, then its open positions.</summary>
Public Class PortfolioWindowTests

    ''' <summary>
    ''' The opening balance, cash and equity all equal dCash, and one matching deposit is booked, so
    ''' the account's totals agree with its transaction list.
    ''' </summary>
    Private Shared Function MadeAccount(ByVal sName As String, ByVal dCash As Double) As IAccount
        Dim oAccount As IAccount = New CAccount
        oAccount.AccountName = sName
        oAccount.AccountNumber = ""
        oAccount.OpeningBalance = dCash
        oAccount.CurrentCash = dCash
        oAccount.CurrentEquity = dCash
        oAccount.TaxType = IAccount.enuTaxType.enuPaper
        oAccount.AddTransaction(#1/2/2025#, IAccount.enuTransactionType.enuDeposit, dCash, "opening")
        Return oAccount
    End Function

    ''' <summary>
    ''' Searches nested containers for the first control with that name; if none exists, indexing
    ''' the empty result throws.
    ''' </summary>
    Private Shared Function Grid(ByVal oForm As Form, ByVal sName As String) As C1TrueDBGrid
        Return CType(oForm.Controls.Find(sName, True)(0), C1TrueDBGrid)
    End Function

    <Fact>
    Public Sub PortfolioShowsTheAccountsAndTheChosenAccountsPositions()
        ' The call sets the program folder and the error log the window uses; the database it
        ' returns isn't needed here.
        NewBrokerageDB()
        Dim colAccounts As IAccountCollection = New CAccountCollection
        colAccounts.AddAccount("Growth", MadeAccount("Growth", 25000))
        colAccounts.AddAccount("Income", MadeAccount("Income", 10000))
        ' Income is the default, so the window opens on it and the first asserts expect only
        ' Income's position.
        colAccounts.SetDefaultAccount("Income")
        Dim colPositions As IPositionCollection = New CPositionCollection
        Dim oManager As IPositionManager = MadePositions.Manager("Growth", "MSFT")
        MadePositions.AddStock(oManager, 100, 410.5)
        colPositions.AddPosition(oManager)
        oManager = MadePositions.Manager("Income", "T")
        MadePositions.AddStock(oManager, 300, 17.25)
        colPositions.AddPosition(oManager)

        ' Make takes name and value pairs; members not named answer their type's default.
        Dim oBroker As IBrokerClient = MadeObject(Of IBrokerClient).Make("Broker", "Paper", "PaperBased", True)
        Dim oForm As New frmBrokerManager
        ' The first argument is the one the last test varies as the virtual flag; it is True here.
        oForm.Initialize(True, False, False, False, oBroker, MadeObject(Of ITradePlanManager).Make(), MadeObject(Of IOTUtility).Make(), 0)
        oForm.AccountsAdded(colAccounts)
        oForm.OpenPositionsAdded(colPositions)
        ' The broker client answers the window's account choice through the notification routes.
        Dim oRoutes As New CNotificationManager
        Dim sHandle As String = ""
        ' The window is registered for the account events of "Paper", the same name the made
        ' client answers; sHandle receives the handle of that registration.
        oRoutes.AdviseAccountEvents("Paper", oForm, sHandle)
        ' The handler stands in for the broker client: it moves the collection's default first,
        ' then notifies the window, whose positions grid must follow, as the MSFT assert checks.
        AddHandler oForm.OnAccountChanged, Sub(sName As String)
                                               colAccounts.SetDefaultAccount(sName)
                                               oRoutes.NotifyAccountEvent("Paper", CNotificationManager.enuAccountEvent.enuAccountDefaultChanged, colAccounts(sName))
                                           End Sub
        oForm.Show()
        Application.DoEvents()

        Dim oCombo As ComboBox = CType(oForm.Controls.Find("cmbAccount", True)(0), ComboBox)
        ' Items appear in the order the accounts were added.
        Assert.Equal({"Growth", "Income"}, oCombo.Items.Cast(Of String).ToArray())
        Assert.Equal("Income", oCombo.SelectedItem)
        Dim oPositions As C1TrueDBGrid = Grid(oForm, "tdbOpenPositions")
        ' Only the chosen account's positions are listed: T's 300 shares, not Growth's MSFT.
        Assert.Equal(1, oPositions.RowCount)
        Assert.Equal("T", oPositions.Columns("Symbol").CellValue(0))
        Assert.Equal(300.0F, CSng(oPositions.Columns("Quantity").CellValue(0)))

        ' Setting SelectedItem raises OnAccountChanged, which then goes through the route set up
        ' above.
        oCombo.SelectedItem = "Growth"
        Application.DoEvents()
        Assert.Equal(1, oPositions.RowCount)
        Assert.Equal("MSFT", oPositions.Columns("Symbol").CellValue(0))
        ' The handler's change of default shows that the event reached it.
        Assert.Equal("Growth", colAccounts.DefaultAccount.AccountName)
        Assert.Equal("", ErrorLog())
        oForm.Shutdown()
    End Sub

    ''' <summary>Two closed trades in one symbol on the same days, one alone and one as a leg of a basket
    ''' (two position managers): the broker removes the one, the other stays.</summary>
    <Fact>
    Public Sub ARemovedClosedPositionLeavesTheOtherManagersPositionOfThatSymbol()
        NewBrokerageDB()
        Dim colAccounts As IAccountCollection = New CAccountCollection
        colAccounts.AddAccount("Growth", MadeAccount("Growth", 25000))
        colAccounts.SetDefaultAccount("Growth")
        Dim colHistory As IPositionHistCollection = New CPositionHistCollection
        ' Both closed positions are kept so that one of them can be passed to the removal notice.
        Dim aoClosed(1) As IPosition
        For i As Integer = 0 To 1
            Dim oManager As IPositionManager = MadePositions.Manager("Growth", "MSFT")
            ' The IDs "Growth-MSFT-0" and "Growth-MSFT-1" make two managers for the same account
            ' and symbol; their quantities are 100 and 200.
            oManager.ID = "Growth-MSFT-" & i
            aoClosed(i) = MadePositions.AddStock(oManager, 100 * (i + 1), 410.5)
            ' The two closed positions share account, symbol, price and exit day; they differ only
            ' in this manager link and in quantity.
            aoClosed(i).ManagerID = oManager.ID
            aoClosed(i).ExitDate = #3/6/2025#
            colHistory.AddPosition(oManager)
        Next

        Dim oForm As New frmBrokerManager
        oForm.Initialize(True, False, False, False, MadeObject(Of IBrokerClient).Make("Broker", "Paper", "PaperBased", True), MadeObject(Of ITradePlanManager).Make(), MadeObject(Of IOTUtility).Make(), 0)
        oForm.AccountsAdded(colAccounts)
        oForm.HistPositionsAdded(colHistory)
        oForm.Show()
        Application.DoEvents()
        Dim oHistory As C1TrueDBGrid = Grid(oForm, "tdbHistPositions")
        Assert.Equal(2, oHistory.RowCount)

        ' Removing the 100-share position (i = 0) must leave the 200-share row of the other
        ' manager.
        CType(oForm, IPositionEventsNotify).PositionHistoryRemoved(aoClosed(0))
        Application.DoEvents()
        Assert.Equal(1, oHistory.RowCount)
        Assert.Equal(200.0F, CSng(oHistory.Columns("Quantity").CellValue(0)))
        Assert.Equal("", ErrorLog())
        oForm.Shutdown()
    End Sub

    ''' <summary>The Open Orders page: the orders grid and the legs grid each take the extended row
    ''' selection that the page sets up for them.</summary>
    <Fact>
    Public Sub OpenOrdersAndTheirLegsTakeExtendedRowSelection()
        NewBrokerageDB()
        Dim oForm As New frmBrokerManager
        oForm.Initialize(True, False, False, False, MadeObject(Of IBrokerClient).Make("Broker", "Paper", "PaperBased", True), MadeObject(Of ITradePlanManager).Make(), MadeObject(Of IOTUtility).Make(), 0)
        oForm.Show()
        Application.DoEvents()

        ' Both grids are checked on a form that has been shown but holds no orders.
        Assert.Equal(MultiSelectEnum.Extended, Grid(oForm, "tdbOpenOrders").MultiSelect)
        Assert.Equal(MultiSelectEnum.Extended, Grid(oForm, "tdbOpenOrdersLegs").MultiSelect)
        Assert.Equal("", ErrorLog())
        oForm.Shutdown()
    End Sub

    ''' <summary>A broker that is not virtual (the paper broker out of virtual mode) shows Edit Order
    ''' and the cash page's Edit and Delete Entry beside the grids; a virtual one hides Edit Order.</summary>
    <Fact>
    Public Sub TheEditButtonsShowForABrokerThatIsNotVirtual()
        NewBrokerageDB()
        ' The form is built twice on one database, first not virtual and then virtual.
        For Each bVirtual As Boolean In {False, True}
            Dim oForm As New frmBrokerManager
            oForm.Initialize(bVirtual, False, False, False, MadeObject(Of IBrokerClient).Make("Broker", "Paper", "PaperBased", True), MadeObject(Of ITradePlanManager).Make(), MadeObject(Of IOTUtility).Make(), 0)
            oForm.Show()
            ' A virtual broker's window has no cash page.
            For Each sButton As String In If(bVirtual, {"cmdEditOrder"}, {"cmdEditOrder", "cmdEditEntry", "cmdDeleteEntry"})
                ' The code walks up the parents to the TabPage that holds the button and selects
                ' that page, because a control whose parent page is hidden reports Visible as
                ' False.
                Dim oButton As Control = oForm.Controls.Find(sButton, True)(0), oPage As Control = oButton
                Do Until TypeOf oPage Is TabPage
                    oPage = oPage.Parent
                Loop
                CType(oPage.Parent, TabControl).SelectedTab = CType(oPage, TabPage)
                Application.DoEvents()
                ' The button must be visible exactly when the broker is not virtual; the button's
                ' name is the failure message.
                Assert.True(oButton.Visible = Not bVirtual, sButton)
            Next
            ' Cancel Order moves up to Edit's row only where Edit is hidden.
            Assert.True((oForm.Controls.Find("cmdCancelOrder", True)(0).Top = oForm.Controls.Find("cmdEditOrder", True)(0).Top) = bVirtual)
            oForm.Shutdown()
        Next
        ' The log is checked once, after both forms have been shut down.
        Assert.Equal("", ErrorLog())
    End Sub

End Class
