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

    Private Shared Function FreePort() As Integer
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        FreePort = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
    End Function

    Private moServer As CGeometryServer
    Private moAPI As CServerScanAPI
    Private mnLogon As ObviRia.enuNSError = ObviRia.enuNSError.enuUnknown
    Private ReadOnly moLoggedOn As New ManualResetEvent(False)
    Private moGeometry As CGeometryData
    Private ReadOnly moGeometryChanged As New ManualResetEvent(False)

    ''' <summary>
    ''' Starts the stand-in and logs in as the program does: the library's log first, then
    ''' Initialize with the gateway, which answers through OnLogon.
    ''' </summary>
    Private Sub LogOn(ByVal sUser As String)
        Dim nGatewayPort As Integer = FreePort()

        moServer = New CGeometryServer
        moServer.Start(nGatewayPort, FreePort(), 500)
        Call New CMWAPILib().InitError("VTMWAPI.Tests.log")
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
            Assert.Equal(alId(0), tGot.lSymbolId)
            ' The server knows the symbol by its own id and sent it one of these geometries.
            tGot.lSymbolId = ObviRia.tSymbol.Key("IBM", "US", CByte(enuSymbolType.enuSymbolTypeStock))
            Assert.Contains(tGot, moServer.SentGeometry(tGot.lSymbolId))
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
