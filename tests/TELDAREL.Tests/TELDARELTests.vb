Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports GatewayServer
Imports TELDAREL
Imports TELDAREL.AnalyticsServer
Imports Xunit
Imports ZenveLor

''' <summary>
''' The gateway login and the analytics client against the stand-ins, which each test starts on
''' 127.0.0.1 at free ports: the program folder's Database\VTWeb.INI names the gateway, whose login
''' reply names the analytics server.
''' </summary>
Public Class TELDARELTests
    Implements IDisposable, IClassFixture(Of TELDARELTests.CAnalyticsServer)

    ''' <summary>
    ''' The analytics stand-in runs as its own program for the whole class: Mono's WCF listener can
    ''' fail on a thread of its own after it is closed, which would end the process that hosts it.
    ''' </summary>
    Public NotInheritable Class CAnalyticsServer
        Implements IDisposable

        Public ReadOnly Port As Integer = FreePort()
        Private ReadOnly moProcess As Process

        Public Sub New()
            moProcess = Process.Start(New ProcessStartInfo("mono", ControlChars.Quote & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AnalyticsServer.exe") & ControlChars.Quote & " " & Port) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            moProcess.StandardOutput.ReadLine()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            moProcess.Kill()
            moProcess.WaitForExit()
        End Sub
    End Class

    Private ReadOnly mnAnalyticsPort As Integer
    Private ReadOnly moGateway As New CGatewayServer

    Private Shared Function FreePort() As Integer
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        FreePort = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
    End Function

    ''' <summary>
    ''' The socket framework opens its listeners on threads of its own: wait until the port answers.
    ''' </summary>
    Private Shared Sub WaitForListener(ByVal nPort As Integer)
        For nTry As Integer = 1 To 100
            Try
                Using oClient As New TcpClient("127.0.0.1", nPort)
                End Using
                Exit Sub
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub New(ByVal oAnalytics As CAnalyticsServer)
        mnAnalyticsPort = oAnalytics.Port
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "teldarel-" & Guid.NewGuid().ToString("N"))
        Dim nGatewayPort As Integer = FreePort()
        Dim anPorts() As Integer = Array.ConvertAll(CGatewayServer.PortKeys, Function(sKey) FreePort())

        Directory.CreateDirectory(Path.Combine(sDir, "Database"))
        File.WriteAllText(Path.Combine(sDir, "Database", "VTWeb.INI"), "[OmniData]" & vbCrLf & "Gateway1=127.0.0.1:" & nGatewayPort & vbCrLf)
        VelnoMex.modAppUtils.AppPath = sDir
        ' The login records the entitlements in the program's globals, which the program makes at start.
        VelnoMex.modUtilityMain.goGlobals = New VelnoMex.CGlobals
        modOTError.InitError(sDir, "TELDAREL.log")
        anPorts(Array.IndexOf(CGatewayServer.PortKeys, "AnalyticsPort")) = mnAnalyticsPort
        moGateway.Start(nGatewayPort, anPorts)
        WaitForListener(nGatewayPort)
        modGatewayMain.Initialize()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        moGateway.Stop()
    End Sub

    <Fact>
    Public Sub LoginReadsTheServerListsAndGrantsNoEntitlement()
        Dim oConn As New CGatewayConn
        Dim oResult As CGatewayConn.CLoginResult = Nothing

        oConn.Connect(modCommDataFeed.enuDataMode.dmCharts, "trader", "secret", TimeSpan.FromSeconds(30), oResult)
        Try
            Assert.True(oConn.mbConnected)
            Assert.Equal(New String() {"127.0.0.1"}, oResult.asAnalyticsServers)
            Assert.Equal(New Integer() {mnAnalyticsPort}, oResult.anAnalyticsPorts)
            Assert.False(oResult.IsEntitledForSymbolType("US", enuSymbolType.enuSymbolTypeStock, False))
        Finally
            oConn.Disconnect()
            oConn.Dispose()
        End Try
        Assert.False(oConn.mbConnected)
    End Sub

    ''' <summary>
    ''' The gateway's refusal comes back as its error code, which the service clients read as bad
    ''' credentials.
    ''' </summary>
    <Fact>
    Public Sub RefusedLoginIsABadCredentialsError()
        Dim oResult As CGatewayConn.CLoginResult = Nothing

        Dim oEx As Exception = Record.Exception(Sub() Call New CGatewayConn().Connect(modCommDataFeed.enuDataMode.dmCharts, "", "secret", TimeSpan.FromSeconds(30), oResult))

        Assert.Equal(ObviRia.enuNSError.enuInvalidUserPassword, Assert.IsType(Of ObviRia.CNSException)(oEx).ErrorCode)
        Assert.True(AnalyticsAPI.IsBadCredentialsException(oEx))
    End Sub

    ''' <summary>
    ''' A symbol the analytics server doesn't know is refused at once (its fault reaches the client,
    ''' which reconnects), not left unanswered until the client's timeout.
    ''' </summary>
    <Fact>
    Public Sub UnknownSymbolIsRefusedAtOnce()
        Dim oAPI As New AnalyticsAPI
        modOTError.SilentReport = True
        oAPI.Initialize("trader", "secret", "VelmeVik", "11.0", 30)
        oAPI.Connect()
        Dim oWatch As Stopwatch = Stopwatch.StartNew()

        Assert.Null(oAPI.GetSymbolInfo("ZZZZ"))
        Assert.InRange(oWatch.Elapsed.TotalSeconds, 0, 10)
        oAPI.Disconnect()
    End Sub

    ''' <summary>
    ''' As 092's frmAddGroupForSymbol builds a group: connect (through the gateway), the data columns
    ''' to rank by, the group: the three biggest by market cap of MSFT's sector.
    ''' </summary>
    <Fact>
    Public Sub BuildGroupReturnsTheGroupOfTheSymbolsSector()
        Dim oAPI As New AnalyticsAPI

        oAPI.Initialize("trader", "secret", "VelmeVik", "11.0", 30)
        oAPI.Connect()
        Try
            Dim oColumn As TELDARELDataColumn = oAPI.DataColumns.Single(Function(o) o.Name = "Market Cap")
            Dim aoGroup As List(Of ExtendedSymbolInfo) = oAPI.BuildGroup("MSFT", "f"c, oColumn.Id, oColumn.Name, 3, "D"c, "sector", enuPeriodicity.enuPeriodDaily, 1, False)

            Assert.Equal(New String() {"NVDA", "ORCL", "AMD"}, aoGroup.Select(Function(o) o.Symbol).ToArray())
            Assert.Equal(2200.0, aoGroup(0).Fields.Single().Value)
        Finally
            oAPI.Dispose()
        End Try
    End Sub

End Class
