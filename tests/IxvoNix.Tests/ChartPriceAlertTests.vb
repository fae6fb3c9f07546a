Imports System.IO
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' A price alert on the chart of a feed symbol (one the symbols database doesn't list): the
''' chart's right-click menu > Add Alert... at the last price, the feed's trades fire it in the
''' session, and the focus list's alerts popup edits and deletes it.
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

            ' Right click on the price: the chart's menu (its symbol looked up in every symbol table).
            Dim nID As Short = CShort(ChartMouseTests.Member(oWindow, "WindowID"))
            Converted().FormMouseDown(nID, 2S, 0S, 300.0F, 150.0F)
            Converted().FormMouseUp(nID, 2S, 0S, 300.0F, 150.0F)
            Dim oMenu As VelnoMex.CContextMenu = CType(ChartMouseTests.Member(Converted(), "moChartMenu"), VelnoMex.CContextMenu)
            Assert.True(WaitFor(Function() oMenu.Menu("mnuAddAlert") IsNot Nothing AndAlso oMenu.Menu("mnuAddAlert").Owner.Visible, 3))
            Assert.Equal(sErrors, LoggedErrors())

            ' Add Alert...: the last trade at or above a cent under the last price, on the daily bars.
            Dim fLimit As Single = CSng(oData.GetRTFieldDouble(enuField.enuFieldLast) - 0.01)
            WhenShown(Function(f) f.GetType().Name = "frmEditAlert", Sub(f)
                                                                            Field(f, "txtLimit").Text = fLimit.ToString("R")
                                                                            CType(Field(f, "cmbPC"), ComboBox).SelectedIndex = CType(Field(f, "cmbPC"), ComboBox).Items.Count - 1
                                                                            CType(f.AcceptButton, Button).PerformClick()
                                                                        End Sub)
            oMenu.Menu("mnuAddAlert").PerformClick()
            Dim oAlerts As INSCollection = CType(goAlertManager, VTBrokerageEngine110.CVTAlertManager).Alerts
            Assert.Equal(1, oAlerts.Count)
            Dim oAlert As VTBrokerageEngine110.CVTAlert = CType(oAlerts(0), VTBrokerageEngine110.CVTAlert)
            Assert.Equal("IBM", oAlert.Symbol)
            Assert.Equal(IAlertManager.enuAlertType.ALERT_rtLast, oAlert.RTField)

            ' The feed's trades fire it in the session; outside it a trade never fires.
            If oData.TradePeriodPC(enuPeriodicity.enuPeriodDaily, 1).InSession(oData.GetRTFieldDate(enuField.enuFieldTradeTime)) Then
                Assert.True(WaitFor(Function() oAlert.Fired, 10))
                Assert.True(oAlert.FiredAt >= fLimit)
            Else
                WaitFor(Function() oAlert.Fired, 2)
                Assert.False(oAlert.Fired)
            End If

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
