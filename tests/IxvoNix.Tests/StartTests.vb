Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>The program's start: the main window's Load makes the launcher, which starts everything.</summary>
Public Class StartTests

    <Fact>
    Public Sub TheStartMakesTheGlobalsAndShowsTheMainWindow()
        Dim oMain As IxvoNix.mdiMain = Program.Main()

        Assert.True(oMain.Visible, LoggedErrors())
        Assert.NotNull(Converted())
        Assert.NotNull(modUtilityMain.goWorld)
        Assert.NotNull(modUtilityMain.goBrokerManager)
        Assert.NotNull(modUtilityMain.goVote)
        Assert.NotNull(VTProcess110.modMain.goDataServer)
        ' The example profile (PROFILES\Default.vtp) is open, with its made symbols.
        Assert.Equal("Default", modUtilityMain.goProfile.Name)
        Assert.Equal(New String() {"ACME", "BOLT"}, masStartSymbols)
    End Sub

    ''' <summary>
    ''' The program's own settings (App.config) are still read after the start has made the web
    ''' service client: the Elite broker's endpoint, the tests' listening address.
    ''' </summary>
    <Fact>
    Public Sub TheProgramsSettingsAreReadAfterTheStart()
        Program.Main()
        Dim oClients As ServiceModel.Configuration.ClientSection = CType(Configuration.ConfigurationManager.GetSection("system.serviceModel/client"), ServiceModel.Configuration.ClientSection)

        Assert.Contains("SWLiveEliteBrokerTcp", oClients.Endpoints.Cast(Of ServiceModel.Configuration.ChannelEndpointElement)().Select(Function(o) o.Name))
        Assert.Equal("127.0.0.1", ObviRia.CAppConfig.GetString("appSettings", "ListenHost", ""))
    End Sub

    <Fact>
    Public Sub TheProfilesSymbolIsChartedInAWindowOfItsOwn()
        Program.Main()

        Assert.True(masStartCharts.Any(Function(s) s.StartsWith("ACME - Acme Made Industries")), LoggedErrors())
    End Sub

    ''' <summary>
    ''' Without the PRO licence (refused here) the start offers none of the user's scripts: the
    ''' indicator script there before the start (VBA\Indicators\StartRange.txt) is not among the
    ''' charts' indicators, as the voting engine adds the scripts only under that licence.
    ''' </summary>
    <Fact>
    Public Sub WithoutThePROLicenceTheStartOffersNoUserScript()
        Program.Main()

        Assert.Contains("Aroon", masStartIndicators)
        Assert.DoesNotContain("StartRange", masStartIndicators)
    End Sub

    ''' <summary>
    ''' The geometry servers left on ([Options] GeometryServer, as Tools or the leading indicator's
    ''' popup saves it) are on again at the next start: the program, started from a copy of its
    ''' folder, connects to the geometry gateway of its server settings (a listener here).
    ''' </summary>
    <Fact>
    Public Sub TheGeometryServersLeftOnConnectAtTheStart()
        Dim sRun As String = IO.Path.Combine(IO.Path.GetTempPath(), "start-" & Guid.NewGuid().ToString("N"))
        Dim sOut As String = IO.Path.Combine(sRun, "out")
        CopyFolder(IO.Path.GetFullPath(IO.Path.Combine(msDir, "..", "..", "..", "..", "out")), sOut)
        Dim oListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oListener.Start()
        CIni.SaveStringToIni(IO.Path.Combine(sOut, "Database", "VTWeb.INI"), "ServerScans", "SRV1", "127.0.0.1")
        CIni.SaveStringToIni(IO.Path.Combine(sOut, "Database", "VTWeb.INI"), "ServerScans", "PORT1", CStr(CType(oListener.LocalEndpoint, Net.IPEndPoint).Port))
        Using oIni As New CIni(IO.Path.Combine(sOut, "VelmeVik.otd"), "Ini")
            oIni.SaveData("Options", "GeometryServer", True)
        End Using
        Dim oStart As New ProcessStartInfo("mono", """" & IO.Path.Combine(sOut, "IxvoNix.exe") & """") With {.UseShellExecute = False}
        oStart.EnvironmentVariables("MONO_IOMAP") = "all"
        oStart.EnvironmentVariables("MONO_ENV_OPTIONS") = "--debug"
        oStart.EnvironmentVariables("MONO_REGISTRY_PATH") = IO.Path.Combine(sRun, "registry")
        Dim oProgram As Process = Process.Start(oStart)
        Try
            Assert.True(oListener.AcceptTcpClientAsync().Wait(TimeSpan.FromMinutes(2)), "no connection to the geometry gateway")
        Finally
            oProgram.Kill()
            oProgram.WaitForExit()
            oListener.Stop()
            IO.Directory.Delete(sRun, True)
        End Try
    End Sub

End Class
