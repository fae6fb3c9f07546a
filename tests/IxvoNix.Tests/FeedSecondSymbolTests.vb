' Runs the feed for a new profile and checks that a symbol added but never charted still gets its
' daily bars from the broker's data manager. Symbols are added through the Add Symbol dialog, the
' feed is connected, and only IBM is charted before MSFT is added. The test then needs more than
' 200 MSFT bars. Afterwards the feed is disconnected, the data service is set back to None and the
' Default profile is reopened.
Imports System.IO
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' A second symbol of the feed, never charted: the paper broker asks the data manager for its
''' bars (CPaperClient.PlaceOrder refuses "No Data" without them), and the feed's history gives them.
''' </summary>
Public Class FeedSecondSymbolTests

    ''' <summary>
    ''' Answers the Add Symbol dialog that the menu command opens. The timer checks every 50 ms and
    ''' is disposed on its first match, so each call fills in exactly one dialog.
    ''' </summary>
    Private Shared Sub AddSymbol(ByVal sSymbol As String)
        Dim oTimer As New Timer With {.Interval = 50}
        AddHandler oTimer.Tick, Sub()
                                    Dim oForm As Form = OpenForms(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.Text = "Add Symbol")
                                    If oForm Is Nothing Then Exit Sub
                                    oTimer.Dispose()
                                    Controls(oForm).OfType(Of TextBox)().Single().Text = sSymbol
                                    Controls(oForm).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = "OK").PerformClick()
                                End Sub
        ' The timer starts before the menu call so that it is already running when the dialog
        ' appears.
        oTimer.Start()
        Converted().mnuPopupAddSymbolClick()
    End Sub

    <Fact>
    Public Sub ASecondFeedSymbolGetsItsBarsForThePaperBroker()
        Program.Main()
        ' A fresh profile keeps the added symbols out of the Default profile, which the Finally
        ' block reopens.
        Converted().mnuFileNewClick(Path.Combine(msDir, "PROFILES", "Feed2.vtp"))
        goGlobals.goIni.SaveData("Data Settings", "RTService", "omniData")
        Try
            AddSymbol("IBM")
            Item("mnuToolsInitializeDatafeed").PerformClick()
            Converted().ReplaceChart("IBM", True, False)
            AddSymbol("MSFT")
            Dim atSymbols() As tSymbol = Nothing
            goWorld.GetAllSymbols(atSymbols)
            Dim tMSFT As tSymbol = atSymbols.Single(Function(t) t.sSymbol = "MSFT")

            ' As CPaperClient.PlaceOrder asks for them.
            Dim oDP As CNSDPBase = goBrokerManager.DataManager.GetDP("MSFT", tMSFT.sCountry, tMSFT.sExchange, enuSymbolType.enuSymbolTypeStock, enuPeriodicity.enuPeriodDaily, 1)

            ' Logged errors serve as the failure message when no data provider or too few bars
            ' come back.
            Assert.True(oDP IsNot Nothing AndAlso oDP.NumRec > 200, LoggedErrors())
        Finally
            Item("mnuToolsDisconnect").PerformClick()
            goGlobals.goIni.SaveData("Data Settings", "RTService", "None")
            Converted().mnuFileOpenProfileClick("Default")
        End Try
    End Sub

End Class
