Imports System.IO
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The data settings' real-time feed, the way a user gets to it: OmniData chosen in Edit > Data
''' Settings, symbols the feed carries added to the focus list, the feed connected from the Tools
''' menu (and connected again); the focus list's rows follow the feed.
''' </summary>
Public Class FocusListLiveTests

    ''' <summary>The focus list's row of the symbol: its column's value as shown.</summary>
    Private Shared Function Shown(ByVal sSymbol As String, ByVal sColumn As String) As String
        Dim oGrid As DataGridView = CType(Program.Main().Controls.Find("FocusList", True)(0), DataGridView)
        Dim oRow As DataGridViewRow = oGrid.Rows.Cast(Of DataGridViewRow)().FirstOrDefault(Function(r) CStr(r.Cells("Symbol").Value) = sSymbol)
        Return If(oRow Is Nothing, Nothing, CStr(oRow.Cells(sColumn).Value))
    End Function

    ''' <summary>Focus list popup > Add Symbol..., the symbol typed in its input box.</summary>
    Private Shared Sub AddSymbol(ByVal sSymbol As String)
        ChooseWithDialog(Of Form)(Item("mnuPopupAddSymbol"), Sub(f)
                                                                  Controls(f).OfType(Of TextBox)().Single().Text = sSymbol
                                                                  Controls(f).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = "OK").PerformClick()
                                                              End Sub)
    End Sub

    ''' <summary>The questions the commands ask (a message box: whether the other symbols take the new data source) are answered No.</summary>
    Private Shared Function AnswerNo() As Timer
        Dim oTimer As New Timer With {.Interval = 200}
        AddHandler oTimer.Tick, Sub()
                                    For Each oBox As Form In OpenForms(Of Form)().Where(Function(f) f.Visible AndAlso f.GetType().FullName.Contains("MessageBox"))
                                        oBox.Close()
                                    Next
                                End Sub
        oTimer.Start()
        Return oTimer
    End Function

    <Fact>
    Public Sub OmniDataChosenInTheDataSettingsIsSavedRealTime()
        Program.Main()
        goGlobals.goIni.SaveData("Data Settings", "RTService", "None")
        Dim bRealTimeShown As Boolean
        Dim oNo As Timer = AnswerNo()
        ' OmniData chosen; the form shows Real Time (its designer's choice) and OK saves it.
        ChooseWithDialog(Of Form)(Item("mnuEditDataSettings"), Sub(f)
                                                                    CType(Ctl(f, "cmbDataServices"), ComboBox).Text = "OmniData"
                                                                    bRealTimeShown = CType(Ctl(f, "optOmnidataRT"), RadioButton).Checked
                                                                    CType(Ctl(f, "cmdOk"), Button).PerformClick()
                                                                End Sub)
        Try
            Assert.True(bRealTimeShown)
            Assert.Equal("omniData", goGlobals.goIni.LoadData("Data Settings", "RTService", ""))
            Assert.False(goGlobals.goIni.LoadData("Data Settings", "RTService_BatchDownload", True))
            ' New symbols take the program's own store, which the feed fills.
            Assert.Equal("Dalriza", goOTProcessCallback.GetDefaultDataSource())
        Finally
            oNo.Dispose()
            goGlobals.goIni.SaveData("Data Settings", "RTService", "None")
        End Try
    End Sub

    <Fact>
    Public Sub TheFeedStreamsIntoTheFocusListsValuesAndConnectsAgain()
        Program.Main()
        Converted().mnuFileNewClick(Path.Combine(msDir, "PROFILES", "FocusLive.vtp"))
        goGlobals.goIni.SaveData("Data Settings", "RTService", "omniData")
        goGlobals.goIni.SaveData("Data Settings", "RTService_BatchDownload", False)
        Dim sErrors As String = LoggedErrors()
        Dim oNo As Timer = AnswerNo()
        Try
            AddSymbol("IBM")
            AddSymbol("AAPL")
            Item("mnuToolsInitializeDatafeed").PerformClick()
            ' Each row shows its symbol's last bar once the feed sent its bars; in the session the feed's trades move it.
            Dim oIBM As IOTRTData = VTProcess110.modMain.goDataServer.GetReference("IBM", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, Nothing)
            Dim bInSession As Boolean = oIBM.TradePeriodPC(enuPeriodicity.enuPeriodDaily, 1).InSession(Now)
            VTProcess110.modMain.goDataServer.FreeReference(CType(oIBM, VTProcess110.CRTData), Nothing)
            For Each sSymbol As String In {"IBM", "AAPL"}
                Assert.True(WaitFor(Function() Len(Shown(sSymbol, "Close")) > 0, 20), sSymbol & ": no values")
                Dim sFirst As String = Shown(sSymbol, "Volume")
                If bInSession Then Assert.True(WaitFor(Function() Shown(sSymbol, "Volume") <> sFirst, 20), sSymbol & ": no ticks")
            Next
            ' Connecting again (the same command) signs in anew and streams on.
            Item("mnuToolsInitializeDatafeed").PerformClick()
            Assert.True(VTProcess110.modMain.goDataServer.RTInitialized)
            Dim sAgain As String = Shown("IBM", "Volume")
            If bInSession Then Assert.True(WaitFor(Function() Shown("IBM", "Volume") <> sAgain, 20), "no ticks after connecting again")
            Assert.DoesNotContain("login timed out", ErrorLog())
            Assert.Equal(sErrors, LoggedErrors())
        Finally
            oNo.Dispose()
            Item("mnuToolsDisconnect").PerformClick()
            goGlobals.goIni.SaveData("Data Settings", "RTService", "None")
            Converted().mnuFileOpenProfileClick("Default")
        End Try
    End Sub

End Class
