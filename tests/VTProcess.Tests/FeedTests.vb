Imports System.IO
Imports System.Threading
Imports VTProcess110

''' <summary>
''' The data server on the real-time feed: it loads the OmniData feed (091) through the RT manager
''' (003), logs in (the feed's servers are the NeXX API stand-in's on 127.0.0.1, named by the web
''' service's stand-in), opens a handle for each data object, and the quotes the feed sends go into
''' the object's fields and its last bar.
''' </summary>
Public Class FeedTests

    Private Shared Sub WaitFor(ByVal sWhat As String, ByVal oCondition As Func(Of Boolean))
        Dim dUntil As Date = Now.AddSeconds(30)
        Do Until oCondition()
            Assert.True(Now < dUntil, "Timed out waiting for " & sWhat & "; the log: " & ErrorLog())
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(20)
        Loop
    End Sub

    <Fact>
    Public Sub QuotesUpdateTheLastBar()
        NewFolder(New CPeriod(enuPeriodicity.enuPeriodDaily, 1))
        File.WriteAllText(Path.Combine(msDir, "OTWebService.xml"),
            "<OTWebService><Setting Name=""SS1"" Value=""127.0.0.1"" /><Setting Name=""BD1"" Value=""127.0.0.1"" /></OTWebService>")
        Using oService As New OTWebServiceStandIn.OTWebServiceHost(0, Path.Combine(msDir, "OTWebService.xml"))
            File.WriteAllText(Path.Combine(msDir, "Database", "VTWeb.INI"), "[URLs]" & vbCrLf & "OTWebService=" & oService.Url & vbCrLf)
            ' The strategies (none) and the brokers (none), as the start makes them.
            moGlobals.goVote = New VTVotingEngine110.CStrategyManager
            goBrokerManager = New VTBrokerageEngine110.CBrokerManager

            Dim oServer As CDataServer = modMain.goDataServer
            Dim sFeed As String = GetType(RTNanexx).Assembly.Location
            oServer.CreateObject(New Uri(msDir & "/").MakeRelativeUri(New Uri(sFeed)).ToString().Replace("/", "\"), "RTNanexx")
            oServer.InitializeRealtimeDirect("", "user", "password", 30)
            WaitFor("the login", Function() oServer.RTConnected())

            Dim oNotices As New TradeNotices
            Dim oData As CRTData = oServer.GetReference("IBM", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, oNotices)
            Assert.NotEqual(0, oData.Handle)
            Dim oDP As IOTDP = oData.DPObject(enuPeriodicity.enuPeriodDaily, 1)
            ' The daily history, as the program's data queue asks for it; trades wait for it.
            oServer.RequestData(oData, Date.Today.AddDays(-30), Date.Today, 0, enuPeriodicity.enuPeriodDaily, 1)
            WaitFor("the history", Function() oData.DataLoadDone)
            Dim nBars As Integer = oDP.NumRec
            Assert.True(nBars > 0, ErrorLog())

            ' A trade after the history, and the next one (so the first has gone through the bars).
            Dim aBar() As Single = {oDP.Open(nBars - 1), oDP.High(nBars - 1), oDP.Low(nBars - 1), oDP.Close(nBars - 1)}
            WaitFor("a trade", Function() oData.GetRTFieldDate(enuField.enuFieldTradeTime) <> Date.MinValue)
            Dim dTrade As Date = oData.GetRTFieldDate(enuField.enuFieldTradeTime)
            WaitFor("the next trade", Function() oData.GetRTFieldDate(enuField.enuFieldTradeTime) > dTrade)
            ' The listeners hear of the trades as trades (a quote follows each one in the same batch).
            WaitFor("a trade's notice", Function() oNotices.bTrade)
            If oDP.TradePeriodPC.InSession(dTrade) Then
                ' In the session today's bar closes at the trade and spans it.
                WaitFor("the bar at the trade", Function() oDP.Close(oDP.NumRec - 1) = CSng(oData.GetRTFieldDouble(enuField.enuFieldLast)))
                Dim fLast As Single = CSng(oData.GetRTFieldDouble(enuField.enuFieldLast))
                Assert.Equal(nBars, oDP.NumRec)
                Assert.Equal(oData.GetRTFieldDate(enuField.enuFieldTradeTime).Date, oDP.Date(oDP.NumRec - 1).Date)
                Assert.InRange(fLast, oDP.Low(oDP.NumRec - 1), oDP.High(oDP.NumRec - 1))
            Else
                ' Out of the session (the feed trades at any hour) the daily bars drop the trade.
                Assert.Equal(nBars, oDP.NumRec)
                Assert.Equal(aBar, {oDP.Open(nBars - 1), oDP.High(nBars - 1), oDP.Low(nBars - 1), oDP.Close(nBars - 1)})
            End If
            oServer.Terminate()
        End Using
    End Sub

    ''' <summary>A listener of the data object: whether a tick notice told of a trade.</summary>
    Private Class TradeNotices
        Implements IOTDataNotify
        Friend bTrade As Boolean
        Private Sub NotifyTick(ByVal oRTData As IOTRTData, ByVal bTrade As Boolean, ByVal bLastTick As Boolean) Implements IOTDataNotify.NotifyTick
            Me.bTrade = Me.bTrade OrElse bTrade
        End Sub
        Private Sub NotifyBars(ByVal oRTData As IOTRTData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumBars As Integer) Implements IOTDataNotify.NotifyBars
        End Sub
        Private Sub NotifyChange(ByVal oRTData As IOTRTData, ByVal nMessage As enuDataChangedType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IOTDataNotify.NotifyChange
        End Sub
        Private ReadOnly Property Name As String Implements IOTDataNotify.Name
            Get
                Return "FeedTests"
            End Get
        End Property
        Private ReadOnly Property IsChart As Boolean Implements IOTDataNotify.IsChart
            Get
                Return False
            End Get
        End Property
    End Class

End Class
