Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The focus list's right button on a symbol's row: the positions' popup on its Position cell
''' closes the position, the alerts' popup on a row whose group has an alert edits and deletes it.
''' </summary>
Public Class FocusListPopupTests

    ''' <summary>The next visible window of the type (a dialog in its own message loop) is handed to fnFill.</summary>
    Private Shared Sub WhenShown(ByVal sType As String, ByVal fnFill As Action(Of Form))
        Dim oTimer As New Timer With {.Interval = 50}
        AddHandler oTimer.Tick, Sub()
                                    Dim oForm As Form = OpenForms(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.GetType().Name = sType)
                                    If oForm Is Nothing Then Exit Sub
                                    oTimer.Dispose()
                                    fnFill(oForm)
                                End Sub
        oTimer.Start()
    End Sub

    ''' <summary>The right button let go over the symbol's cell of that column in the focus list.</summary>
    Private Shared Sub RightClick(ByVal sSymbol As String, ByVal sColumn As String)
        Dim oGrid As DataGridView = CType(Program.Main().Controls.Find("FocusList", True)(0), DataGridView)
        Dim nRow As Integer = oGrid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("Symbol").Value) = sSymbol).Index
        GetType(DataGridView).GetMethod("OnCellMouseClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(oGrid,
            {New DataGridViewCellMouseEventArgs(oGrid.Columns(sColumn).Index, nRow, 5, 5, New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0))})
    End Sub

    <Fact>
    Public Sub ThePositionsPopupOnAHeldPositionClosesIt()
        Program.Main()
        Converted().mnuFileOpenProfileClick("Default")
        Dim sErrors As String = LoggedErrors()
        Dim oClient As IBrokerClient = goBrokerManager.DefaultBroker
        Dim sError As String = ""
        Assert.True(oClient.AddAccount("", "Popup", 100000, New CCommissions, 0.5, True, Now, sError), sError)

        ' Portfolio > Open Positions > Open Position: 100 ACME bought on its last days' bars.
        goBrokerManager.ShowPositionInfo()
        Dim oWindow As Form = OpenForms(Of Form)().Single(Function(f) f.GetType().Name = "frmBrokerManager")
        Dim oAccounts As ComboBox = CType(Ctl(oWindow, "cmbAccount"), ComboBox)
        oAccounts.SelectedIndex = oAccounts.Items.Cast(Of Object)().ToList().FindIndex(Function(o) oAccounts.GetItemText(o).StartsWith("Popup"))
        WhenShown("frmNewPosition", Sub(f)
                                        Ctl(f, "txtSymbol").Text = "ACME"
                                        CType(Ctl(f, "cmdSetSymbol"), Button).PerformClick()
                                        WhenShown("frmNewTransaction", Sub(t)
                                                                           Ctl(t, "txtDate").Text = "12/28/2023 10:00"
                                                                           Ctl(t, "txtQuantity").Text = "100"
                                                                           Ctl(t, "txtPrice").Text = "30.10"
                                                                           Ctl(t, "txtCommission").Text = "1"
                                                                           CType(Ctl(t, "cmdSave"), Button).PerformClick()
                                                                       End Sub)
                                        CType(Ctl(f, "cmdAdd"), Button).PerformClick()
                                        CType(Ctl(f, "cmdSave"), Button).PerformClick()
                                    End Sub)
        CType(Ctl(oWindow, "cmdOpenPosition"), Button).PerformClick()
        oWindow.Close()
        Assert.NotNull(oClient.OpenPositionCollection.Position("Popup", "ACME", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock))

        ' The focus list's Position column (columns' popup) shows the default account's position; its
        ' popup closes it.
        Dim sDefault As String = oClient.DefaultAccount.AccountName
        oClient.SetDefaultAccount("Popup")
        Converted().mnuPopupColumnsPositionClick()
        Try
            RightClick("ACME", "Position")
            Assert.True(Program.Main().mnuPopupPositions.Visible)
            Program.Main().mnuPopupPositions.Close()
            Program.Main().mnuPopupPositionsClosePosition.PerformClick()
        Finally
            Converted().mnuPopupColumnsPositionClick()
            oClient.SetDefaultAccount(sDefault)
        End Try
        Dim oData As VTProcess110.CRTData = VTProcess110.modMain.goDataServer.GetReference("ACME", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, Nothing)
        Dim bInSession As Boolean = CType(oData, IOTRTData).TradePeriodPC(enuPeriodicity.enuPeriodDaily, 1).InSession(Now)
        VTProcess110.modMain.goDataServer.FreeReference(oData, Nothing)
        If bInSession Then
            ' Sold at once on the last bar.
            Assert.Null(oClient.OpenPositionCollection.Position("Popup", "ACME", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock))
        Else
            ' Outside the session the closing sell waits for the open.
            Assert.Contains(oClient.OpenOrderCollection.Orders.Cast(Of IOrder)(), Function(o) o.AccountName = "Popup" AndAlso o.OrderAction = IOrder.enuOrderAction.enuSell AndAlso o.Quantity = 100)
        End If
        Assert.Equal(sErrors, LoggedErrors())
    End Sub

    ''' <summary>The alert window answered: an alert on new signals, OK.</summary>
    Private Shared Sub OnNewSignals(ByVal oForm As Form)
        oForm.Controls.OfType(Of CheckBox)().First(Function(c) c.Text = TL("New")).Checked = True
        CType(oForm.AcceptButton, Button).PerformClick()
    End Sub

    <Fact>
    Public Sub TheAlertsPopupEditsAndDeletesTheGroupsAlert()
        Program.Main()
        Converted().mnuFileOpenProfileClick("Default")
        Dim sErrors As String = LoggedErrors()
        Item("mnuPopupAlertsDeleteAll").PerformClick()
        Dim oAlerts As INSCollection = CType(CObj(goAlertManager).Alerts, INSCollection)
        ' Without an alert the row's popup is the focus list's.
        RightClick("ACME", "Symbol")
        Assert.False(Program.Main().mnuPopupAlerts.Visible)
        Program.Main().mnuPopupFL.Close()

        ' Focus list > Add Alert...: an alert on ACME's group, on new signals.
        ChooseWithDialog(Of Form)(Item("mnuPopupFLAddAlert"), AddressOf OnNewSignals)
        Assert.Equal(1, oAlerts.Count)
        Dim oAlert As IAlert = CType(oAlerts(0), IAlert)
        Assert.False(oAlert.GTC)

        RightClick("ACME", "Symbol")
        Assert.True(Program.Main().mnuPopupAlerts.Visible)
        Program.Main().mnuPopupAlerts.Close()
        ' Edit...: made good till cancelled.
        ChooseWithDialog(Of Form)(Item("mnuPopupAlertsEdit"), Sub(f)
                                                                  f.Controls.OfType(Of CheckBox)().First(Function(c) c.Text = TL("Good till cancelled")).Checked = True
                                                                  CType(f.AcceptButton, Button).PerformClick()
                                                              End Sub)
        Assert.True(oAlert.GTC)
        Item("mnuPopupAlertsDelete").PerformClick()
        Assert.Equal(0, oAlerts.Count)

        ' Two alerts, and Delete All Alerts.
        For nAlert As Integer = 1 To 2
            ChooseWithDialog(Of Form)(Item("mnuPopupFLAddAlert"), AddressOf OnNewSignals)
        Next
        Assert.Equal(2, oAlerts.Count)
        Item("mnuPopupAlertsDeleteAll").PerformClick()
        Assert.Equal(0, oAlerts.Count)
        Assert.Equal(sErrors, LoggedErrors())
    End Sub

End Class
