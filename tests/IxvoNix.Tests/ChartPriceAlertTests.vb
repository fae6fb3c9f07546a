Imports System.IO
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' A price alert on the chart of a feed symbol (one the symbols database doesn't list): the
''' chart's right-click menu > Add Alert... under the last price, the focus list's alerts popup
''' edits and deletes it, and the next one, after the profile is opened again, fires on the
''' feed's trades in the session.
''' </summary>
Public Class ChartPriceAlertTests

    ''' <summary>The alert window's control kept in that field (its controls have no names).</summary>
    Private Shared Function Field(ByVal oForm As Form, ByVal sName As String) As Control
        Return CType(oForm.GetType().GetField(sName, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(oForm), Control)
    End Function

    <Fact>
    Public Sub APriceAlertFromAFeedSymbolsChartFiresAndIsEditedAndDeleted()
        Program.Main()
        Converted().mnuFileNewClick(Path.Combine(msDir, "PROFILES", "FeedAlert.vtp"))
        goGlobals.goIni.SaveData("Data Settings", "RTService", "omniData")
        Dim oAnswer As Timer = WhenShown(Function(f) f.GetType().FullName.Contains("MessageBox"), Sub(f) f.Close(), True)
        Dim oWindow As Object = Nothing
        Try
            ChooseWithDialog(Of Form)(Item("mnuPopupAddSymbol"), Sub(f)
                                                                      Controls(f).OfType(Of TextBox)().Single().Text = "IBM"
                                                                      Controls(f).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = "OK").PerformClick()
                                                                  End Sub)
            Item("mnuToolsInitializeDatafeed").PerformClick()
            oWindow = ChartMouseTests.OpenChart("IBM")
            Dim oData As IOTRTData = ChartMouseTests.Chart(oWindow).RTData
            Assert.True(WaitFor(Function() oData.GetRTFieldDouble(enuField.enuFieldLast) > 0, 20), LoggedErrors())
            Dim sErrors As String = LoggedErrors()

            ' Right click on the price: the chart's menu (its symbol looked up in every symbol table),
            ' Add Alert...: the last trade at or above a dollar under the last price, on the daily bars
            ' (the made prices move a few cents a minute, either way, so the next trade fires it).
            Dim nID As Short = CShort(ChartMouseTests.Member(oWindow, "WindowID"))
            Dim oAlerts As INSCollection = Nothing
            Dim fLimit As Single
            Dim AddAlert As Func(Of VTBrokerageEngine110.CVTAlert) =
                Function()
                    Converted().FormMouseDown(nID, 2S, 0S, 300.0F, 150.0F)
                    Converted().FormMouseUp(nID, 2S, 0S, 300.0F, 150.0F)
                    Dim oMenu As VelnoMex.CContextMenu = CType(ChartMouseTests.Member(Converted(), "moChartMenu"), VelnoMex.CContextMenu)
                    Assert.True(WaitFor(Function() oMenu.Menu("mnuAddAlert") IsNot Nothing AndAlso oMenu.Menu("mnuAddAlert").Owner.Visible, 3))
                    Assert.Equal(sErrors, LoggedErrors())
                    fLimit = CSng(oData.GetRTFieldDouble(enuField.enuFieldLast) - 1)
                    WhenShown(Function(f) f.GetType().Name = "frmEditAlert", Sub(f)
                                                                                    Field(f, "txtLimit").Text = fLimit.ToString("R")
                                                                                    CType(Field(f, "cmbPC"), ComboBox).SelectedIndex = CType(Field(f, "cmbPC"), ComboBox).Items.Count - 1
                                                                                    CType(f.AcceptButton, Button).PerformClick()
                                                                                End Sub)
                    oMenu.Menu("mnuAddAlert").PerformClick()
                    oAlerts = CType(goAlertManager, VTBrokerageEngine110.CVTAlertManager).Alerts
                    Assert.Equal(1, oAlerts.Count)
                    Dim oAdded As VTBrokerageEngine110.CVTAlert = CType(oAlerts(0), VTBrokerageEngine110.CVTAlert)
                    Assert.Equal("IBM", oAdded.Symbol)
                    Assert.Equal(IAlertManager.enuAlertType.ALERT_rtLast, oAdded.RTField)
                    Return oAdded
                End Function
            Dim oAlert As VTBrokerageEngine110.CVTAlert = AddAlert()

            ' The focus list's alerts popup on the symbol: Edit... (a new limit), Delete.
            Dim oGrid As DataGridView = CType(Program.Main().Controls.Find("FocusList", True)(0), DataGridView)
            Dim nRow As Integer = oGrid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("Symbol").Value) = "IBM").Index
            GetType(DataGridView).GetMethod("OnCellMouseClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(oGrid,
                {New DataGridViewCellMouseEventArgs(oGrid.Columns("Symbol").Index, nRow, 5, 5, New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0))})
            Assert.True(Program.Main().mnuPopupAlerts.Visible)
            Program.Main().mnuPopupAlerts.Close()
            ChooseWithDialog(Of Form)(Item("mnuPopupAlertsEdit"), Sub(f)
                                                                      Field(f, "txtLimit").Text = (fLimit + 100).ToString("R")
                                                                      CType(f.AcceptButton, Button).PerformClick()
                                                                  End Sub)
            Assert.Equal(fLimit + 100, oAlert.Limit)
            Item("mnuPopupAlertsDelete").PerformClick()
            Assert.Equal(0, oAlerts.Count)

            ' The profile opened again (its alerts loaded again, the IDs counted from its own; its
            ' charts closed) and a new alert on IBM's chart, with the deleted one's ID: the feed's
            ' trades fire it in the session; outside it a trade never fires.
            Converted().mnuFileOpenProfileClick(Path.Combine(msDir, "PROFILES", "FeedAlert.vtp"))
            oWindow = ChartMouseTests.OpenChart("IBM")
            nID = CShort(ChartMouseTests.Member(oWindow, "WindowID"))
            oData = ChartMouseTests.Chart(oWindow).RTData
            Assert.True(WaitFor(Function() oData.GetRTFieldDouble(enuField.enuFieldLast) > 0, 20), LoggedErrors())
            Dim nDeleted As Integer = oAlert.AlertID
            oAlert = AddAlert()
            Assert.Equal(nDeleted, oAlert.AlertID)
            If oData.TradePeriodPC(enuPeriodicity.enuPeriodDaily, 1).InSession(oData.GetRTFieldDate(enuField.enuFieldTradeTime)) Then
                Assert.True(WaitFor(Function() oAlert.Fired, 10))
                Assert.True(oAlert.FiredAt >= fLimit)
            Else
                WaitFor(Function() oAlert.Fired, 2)
                Assert.False(oAlert.Fired)
            End If
            Assert.Equal(sErrors, LoggedErrors())
        Finally
            oAnswer.Dispose()
            If oWindow IsNot Nothing Then ChartMouseTests.CloseChart(oWindow)
            Item("mnuToolsDisconnect").PerformClick()
            goGlobals.goIni.SaveData("Data Settings", "RTService", "None")
            Converted().mnuFileOpenProfileClick("Default")
        End Try
    End Sub

End Class
