' Runs CServerScanAPI against a CGeometryServer listening on loopback ports chosen at run time,
' and checks its logon, live geometry updates and day-by-day history. LogOn starts the server,
' routes OnLogon and OnGeometryChange into fields and ManualResetEvents, calls Initialize, and
' blocks until OnLogon fires. Each test then works through moAPI and calls LogOff in Finally,
' which terminates the API, stops the server and closes the log that LogOn opened. The answers
' arrive through events, so every wait has a 30-second limit and fails with a message.
Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports GeometryServer
Imports ObviRia
Imports VTMWAPI110
Imports Xunit
Imports ZenveLor

''' <summary>
''' CServerScanAPI against the geometry server's stand-in on 127.0.0.1: it logs in at the gateway,
''' connects to the scan server the gateway names, and raises the geometry of the symbols it
''' registered.
''' </summary>
Public Class ServerScanTests

    ''' <summary>
    ''' Listens on port 0 so the operating system assigns an unused loopback port, reads that port
    ''' number, then releases it for the server to bind.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        FreePort = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
    End Function

    Private moServer As CGeometryServer
    Private moAPI As CServerScanAPI
    ''' <summary>
    ''' Starts as enuUnknown so a test can tell whether a logon answer arrived at all.
    ''' </summary>
    Private mnLogon As ObviRia.enuNSError = ObviRia.enuNSError.enuUnknown
    Private ReadOnly moLoggedOn As New ManualResetEvent(False)
    ''' <summary>
    ''' Only the first geometry update is kept here; later updates just set moGeometryChanged again.
    ''' </summary>
    Private moGeometry As CGeometryData
    Private ReadOnly moGeometryChanged As New ManualResetEvent(False)

    ''' <summary>
    ''' Starts the stand-in and logs in as the program does: the library's log first, then
    ''' Initialize with the gateway, which answers through OnLogon.
    ''' </summary>
    Private Sub LogOn(ByVal sUser As String)
        Dim nGatewayPort As Integer = FreePort()

        Call New CMWAPILib().InitError("VTMWAPI.Tests.log")
        moServer = New CGeometryServer
        moServer.Start(nGatewayPort, FreePort(), 500)
        moAPI = New CServerScanAPI
        AddHandler moAPI.OnLogon, Sub(nStatus As ObviRia.enuNSError)
                                      mnLogon = nStatus
                                      moLoggedOn.Set()
                                  End Sub
        AddHandler moAPI.OnGeometryChange, Sub(nPeriodicity As enuPeriodicity, nCompression As Short, oGeometry As CGeometryData)
                                               If moGeometry Is Nothing Then moGeometry = oGeometry
                                               moGeometryChanged.Set()
                                           End Sub
        moAPI.Initialize(New String() {"127.0.0.1"}, nGatewayPort, 30, ObviRia.enuScanService.enuGeometry, sUser, "secret")
        ' A refused logon also raises OnLogon, so LogOn waits the same way for any user name and
        ' the test reads mnLogon afterwards.
        Assert.True(moLoggedOn.WaitOne(30000), "no logon answer")
    End Sub

    Private Sub LogOff()
        moAPI.Terminate()
        moServer.Stop()
        CFileLog.Terminate()
    End Sub

    <Fact>
    Public Sub LogsInAndReceivesTheGeometryOfARegisteredSymbol()
        Dim alId() As Integer = Nothing

        Try
            LogOn("trader")
            Assert.Equal(ObviRia.enuNSError.enuNoError, mnLogon)

            moAPI.SetTransform(enuMeasure.enuNetPercent, enuMeasure.enuVelocity, enuMeasure.enuDirection, _
                               enuMeasure.enuTrendST, enuMeasure.enuReversalST, enuMeasure.enuTrendLT)
            moAPI.RegisterSymbols(New String() {"IBM"}, New String() {"US"}, New String() {"NYSE"}, _
                                  New enuSymbolType() {enuSymbolType.enuSymbolTypeStock}, 1, alId)
            Assert.True(moGeometryChanged.WaitOne(30000), "no geometry update")

            Assert.Equal(1, moGeometry.Count)
            Dim tGot As tGeometry = moGeometry.GeometryData(0)
            ' The geometry carries the id that RegisterSymbols returned in alId, not the server's
            ' own key.
            Assert.Equal(alId(0), tGot.lSymbolId)
            ' The server knows the symbol by its own id and sent it one of these geometries.
            tGot.lSymbolId = ObviRia.tSymbol.Key("IBM", "US", CByte(enuSymbolType.enuSymbolTypeStock))
            Assert.Contains(tGot, moServer.SentGeometry(tGot.lSymbolId))
        Finally
            LogOff()
        End Try
    End Sub

    ''' <summary>
    ''' A history request for registered symbols is answered a day at a time, each day with the
    ''' geometry of every symbol, then completed.
    ''' </summary>
    <Fact>
    Public Sub RequestedHistoryArrivesDayByDayThenCompletes()
        Dim alId() As Integer = Nothing
        Dim adDates As New List(Of Date)
        Dim oCompleted As New ManualResetEvent(False)

        Try
            LogOn("trader")
            AddHandler moAPI.OnGeometryHistory, Sub(nPeriodicity As enuPeriodicity, nCompression As Short, dDate As Date, oGeometry As CGeometryData, oClock As CSymbolClockData, bDateCompleted As Boolean)
                                                    ' A day is recorded only when it has two geometries
                                                    ' and two clocks whose symbol ids add up to the two
                                                    ' registered ids, so a date is added only when both
                                                    ' symbols arrive.
                                                    If oGeometry.Count = 2 AndAlso oClock.Count = 2 AndAlso _
                                                       oGeometry.GeometryData(0).lSymbolId + oGeometry.GeometryData(1).lSymbolId = alId(0) + alId(1) Then adDates.Add(dDate)
                                                End Sub
            AddHandler moAPI.OnGeometryHistoryCompleted, Sub(nPeriodicity As enuPeriodicity, nCompression As Short) oCompleted.Set()
            moAPI.RegisterSymbols(New String() {"IBM", "MSFT"}, New String() {"US", "US"}, New String() {"NYSE", "NASDAQ"}, _
                                  New enuSymbolType() {enuSymbolType.enuSymbolTypeStock, enuSymbolType.enuSymbolTypeStock}, 2, alId)
            ' A copy of alId is passed, so the ids the handler compares against stay as
            ' RegisterSymbols returned them. 3/4 to 3/6/2024 runs Monday to Wednesday, so three
            ' dates are expected, in order.
            moAPI.RequestGeometryHistory(CType(alId.Clone(), Integer()), 2, #3/4/2024#, #3/6/2024#, enuPeriodicity.enuPeriodDaily, 1)

            Assert.True(oCompleted.WaitOne(30000), "history not completed")
            Assert.Equal(New Date() {#3/4/2024#, #3/5/2024#, #3/6/2024#}, adDates.ToArray())
        Finally
            LogOff()
        End Try
    End Sub

    <Fact>
    Public Sub LogonWithoutUserNameIsRefused()
        Try
            LogOn("")
            Assert.Equal(ObviRia.enuNSError.enuInvalidUserPassword, mnLogon)
        Finally
            LogOff()
        End Try
    End Sub

End Class
