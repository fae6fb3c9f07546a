Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The vendor's services the menus reach, each through its client library as the program joins
''' it, signed in with the user of the data settings: the stand-ins on 127.0.0.1 at free ports, the
''' gateway (whose server lists name the others) and the geometry servers in this process, the WCF
''' servers as programs of their own; the program folder's Database\VTWeb.INI and ServerRouting.ini
''' point the clients at them.
''' </summary>
Public Class ServiceClientTests
    Implements IDisposable

    Private ReadOnly moGateway As New GatewayServer.CGatewayServer
    Private ReadOnly manPorts() As Integer = Array.ConvertAll(GatewayServer.CGatewayServer.PortKeys, Function(s) FreePort())
    Private ReadOnly moServers As New List(Of Process)

    Private Shared Function FreePort() As Integer
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        FreePort = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
    End Function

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

    ''' <summary>A setting of Database\VTWeb.INI.</summary>
    Private Shared Sub SaveWeb(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String)
        CIni.SaveStringToIni(Path.Combine(msDir, "Database", "VTWeb.INI"), sSection, sKey, sValue)
    End Sub

    Public Sub New()
        StrategiesToDoListTests.OpenExample()
        Dim nGateway As Integer = FreePort()
        moGateway.Start(nGateway, manPorts)
        WaitForListener(nGateway)
        SaveWeb("OmniData", "Gateway1", "127.0.0.1:" & nGateway)
        goGlobals.goIni.SaveData("Data Settings", "OmniData_Username", "trader")
        goGlobals.goIni.SaveData("Data Settings", "OmniData_Password", "secret")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each oServer As Process In moServers
            oServer.Kill()
            oServer.WaitForExit()
        Next
        moGateway.Stop()
        StrategiesToDoListTests.BackToDefault()
    End Sub

    ''' <summary>A WCF server's stand-in on a free port (the gateway's list sKey names it); its other arguments follow.</summary>
    Private Function StartServer(ByVal sProgram As String, ByVal sKey As String, Optional ByVal sMore As String = "") As Integer
        Dim nPort As Integer = If(Len(sKey) = 0, FreePort(), manPorts(Array.IndexOf(GatewayServer.CGatewayServer.PortKeys, sKey)))
        Dim oServer As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(msDir, sProgram) & """ " & nPort & " " & sMore) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        moServers.Add(oServer)
        oServer.StandardOutput.ReadLine()
        Return nPort
    End Function

    Private Shared Function FocusList() As DataGridView
        Return CType(Ctl(Program.Main(), "FocusList"), DataGridView)
    End Function

    ''' <summary>The focus list's row of the example's symbol.</summary>
    Private Shared Function ACME() As DataGridViewRow
        Return FocusList().Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells("Symbol").Value) = "ACME")
    End Function

    ''' <summary>The message boxes shown meanwhile are noted and closed.</summary>
    Private Shared Function MessageBoxes(ByVal colTexts As List(Of String)) As Timer
        Return WhenShown(Function(f) f.GetType().FullName.Contains("MessageBox"), Sub(f)
                                                                                      colTexts.Add(String.Join(" ", Controls(f).Select(Function(c) c.Text)) & " " & f.Text)
                                                                                      f.Close()
                                                                                  End Sub, True)
    End Function

    ''' <summary>
    ''' Help > Registration: the ID and password entered go to the licence server's customer lookup
    ''' (a listener here, which answers with an error); the registration is not accepted and what
    ''' the licence closes stays closed.
    ''' </summary>
    <Fact>
    Public Sub RegistrationSendsTheEntriesToTheLicenceServer()
        Dim nPort As Integer = FreePort()
        Dim oListener As New HttpListener()
        oListener.Prefixes.Add("http://127.0.0.1:" & nPort & "/")
        oListener.Start()
        Dim sBody As String = Nothing
        Dim oServer As New Threading.Thread(Sub()
                                                Dim oContext As HttpListenerContext = oListener.GetContext()
                                                sBody = New StreamReader(oContext.Request.InputStream).ReadToEnd()
                                                oContext.Response.StatusCode = 500
                                                oContext.Response.Close()
                                            End Sub)
        oServer.Start()
        SaveWeb("URLs", "OTWebService", "http://127.0.0.1:" & nPort & "/OTWebService/OTWebService.asmx")
        Dim colMessages As New List(Of String)
        WhenShown(Function(f) TypeOf f Is CyraLia.frmGetMyCDKeys, Sub(f)
                                                                      Ctl(f, "txtDalrizaID").Text = "trader7"
                                                                      Ctl(f, "txtPassword").Text = "secret7"
                                                                      CType(Ctl(f, "cmdGetMyCDKeys"), Button).PerformClick()
                                                                  End Sub)
        Dim oMessages As Timer = MessageBoxes(colMessages)
        Try
            Program.Main().mnuHelpRegistration.PerformClick()
            WaitFor(Function() colMessages.Count > 0)
        Finally
            oMessages.Dispose()
            oListener.Close()
        End Try

        Assert.Contains("GetCustInfoEx", sBody)
        Assert.Contains("<sDalrizaID>trader7</sDalrizaID>", sBody)
        Assert.Contains("<sPassword>secret7</sPassword>", sBody)
        Assert.Contains("Registration", colMessages.Single())
        Dim oSecurity As New VTIndi110.CSecurity
        oSecurity.Initialize()
        Assert.False(oSecurity.AuthorizedPRO)
    End Sub

    ''' <summary>
    ''' Focus list popup > Build Group For Symbol on MSFT: 092's window, its search within MSFT's
    ''' sector; the peers the analytics server ranks join the focus list in the group named.
    ''' </summary>
    <Fact>
    Public Sub BuildGroupForSymbolMakesThePeerGroupOfTheAnalyticsServer()
        StartServer("AnalyticsServer.exe", "AnalyticsPort")
        WhenShown(Function(f) f.Text = "Add Symbol", Sub(f)
                                                         Controls(f).OfType(Of TextBox)().Single().Text = "MSFT"
                                                         Controls(f).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = "OK").PerformClick()
                                                     End Sub)
        Converted().mnuPopupAddSymbolClick()
        Dim oRow As DataGridViewRow = FocusList().Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells("Symbol").Value) = "MSFT")
        FocusList().CurrentCell = oRow.Cells("Symbol")
        WhenShown(Function(f) TypeOf f Is QuariVex.frmAddGroupForSymbol, Sub(f)
                                                                             CType(Ctl(f, "cmbSearchList"), ComboBox).SelectedIndex = 1
                                                                             CType(Ctl(f, "cmdOK"), Button).PerformClick()
                                                                         End Sub)

        Converted().mnuPopupAddCorrelatedGroupClick()

        Dim atSymbols() As tSymbol = Nothing
        goWorld.GetAllSymbols(atSymbols)
        Dim asPeers() As String = atSymbols.Where(Function(t) t.sGroup = "MSFT - Technology (Correlation DAY)").Select(Function(t) t.sSymbol).OrderBy(Function(s) s).ToArray()
        For Each tSymbol As tSymbol In atSymbols.Where(Function(t) t.sSymbol = "MSFT" OrElse t.sGroup.StartsWith("MSFT"))
            goWorld.RemoveSymbol(tSymbol.sSymbol, tSymbol.sCountry, tSymbol.sExchange, tSymbol.nSymbolType, tSymbol.sGroup, False)
        Next
        Assert.Equal({"ADBE", "AMD", "CRM", "INTC", "NVDA", "ORCL"}, asPeers)
    End Sub

    ''' <summary>
    ''' A symbol the analytics server doesn't know (the example's ACME) has no industry: the window
    ''' still opens, its group name saying so.
    ''' </summary>
    <Fact>
    Public Sub BuildGroupForAnUnknownSymbolNamesNoIndustry()
        StartServer("AnalyticsServer.exe", "AnalyticsPort")
        FocusList().CurrentCell = ACME().Cells("Symbol")
        Dim sLog As String = Path.Combine(msDir, "VelmeVik.Log"), nLog As Integer = ErrorLog().Length
        Dim sName As String = Nothing
        WhenShown(Function(f) TypeOf f Is QuariVex.frmAddGroupForSymbol, Sub(f)
                                                                             sName = Ctl(f, "txtGroupName").Text
                                                                             CType(Ctl(f, "cmdCancel"), Button).PerformClick()
                                                                         End Sub)

        Converted().mnuPopupAddCorrelatedGroupClick()

        ' The client logs the server's refusal, which the tests that read the whole log don't expect.
        Dim sAdded As String = ErrorLog().Substring(nLog)
        File.WriteAllText(sLog, ErrorLog().Substring(0, nLog))
        Assert.Equal("ACME - (N/A) (Correlation DAY)", sName)
        Assert.Contains("Symbol ACME not found", sAdded)
        Assert.DoesNotContain("ConstructIndustryGroupName", sAdded)
    End Sub

    ''' <summary>
    ''' The focus list's OmniVest columns: the account of the data settings' user on the OmniVest
    ''' server, its position in ACME (shares, side) and the strategy it follows.
    ''' </summary>
    <Fact>
    Public Sub OmniVestColumnsShowTheAccountsPosition()
        File.WriteAllText(Path.Combine(msDir, "OmniVestServer.xml"), "<OmniVestServer><Account User=""trader""><Strategy Id=""7"" Name=""Made Momentum""/>" &
                          "<Position Strategy=""7"" Symbol=""ACME"" Quantity=""300"" EntryPrice=""27.4""/></Account></OmniVestServer>")
        StartServer("OmniVestServer.exe", "OmniVestPort")
        Try
            Converted().mnuPopupColumnsOVSharesClick()
            Converted().mnuPopupColumnsOVSignalClick()
            Converted().mnuPopupColumnsOVStrategyClick()

            Dim oRow As DataGridViewRow = ACME()
            Assert.Equal({"300", "Long", "Made Momentum"}, {"OVShares", "OVSignal", "OVStrategy"}.Select(Function(s) CStr(oRow.Cells(s).Value)).ToArray())

            ' The account changes on the server: the list's values reloaded (a column removed and added) show it.
            File.WriteAllText(Path.Combine(msDir, "OmniVestServer.xml"), "<OmniVestServer><Account User=""trader""><Strategy Id=""7"" Name=""Made Momentum""/>" &
                              "<Position Strategy=""7"" Symbol=""ACME"" Quantity=""-200"" EntryPrice=""29.5""/></Account></OmniVestServer>")
            Converted().mnuPopupColumnsOVSharesClick()
            Converted().mnuPopupColumnsOVSharesClick()
            Assert.Equal({"-200", "Short"}, {"OVShares", "OVSignal"}.Select(Function(s) CStr(ACME().Cells(s).Value)).ToArray())
        Finally
            Converted().mnuPopupColumnsOVSharesClick()
            Converted().mnuPopupColumnsOVSignalClick()
            Converted().mnuPopupColumnsOVStrategyClick()
            ' The connection ends as at the program's close (its keep-alive thread would outlive the tests).
            GetType(VTVelmeVikDLL110.CVTMain).GetMethod("DisconnectOmniVest", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Converted(), Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' The OmniVest server not yet started at the first sign-in: no message box, the failure logged,
    ''' the columns empty; once it is started, the list's next reload (a column added) signs in again
    ''' and shows the account.
    ''' </summary>
    <Fact>
    Public Sub OmniVestColumnsFillOnceTheServerIsStarted()
        File.WriteAllText(Path.Combine(msDir, "OmniVestServer.xml"), "<OmniVestServer><Account User=""trader""><Strategy Id=""7"" Name=""Made Momentum""/>" &
                          "<Position Strategy=""7"" Symbol=""ACME"" Quantity=""300"" EntryPrice=""27.4""/></Account></OmniVestServer>")
        Dim colMessages As New List(Of String), nLog As Integer = ErrorLog().Length
        Dim oMessages As Timer = MessageBoxes(colMessages)
        Try
            Converted().mnuPopupColumnsOVSharesClick()
            Assert.Equal("", CStr(ACME().Cells("OVShares").Value))
            Assert.Contains("OmniVest: ", ErrorLog().Substring(nLog))

            StartServer("OmniVestServer.exe", "OmniVestPort")
            Converted().mnuPopupColumnsBarsClick()
            Assert.Equal("300", CStr(ACME().Cells("OVShares").Value))
        Finally
            oMessages.Dispose()
            GetType(VTVelmeVikDLL110.CVTMain).GetMethod("DisconnectOmniVest", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Converted(), Nothing)
        End Try
        Assert.Empty(colMessages)
    End Sub

    ''' <summary>
    ''' The leading indicator's popup (on the focus list's leading indicator column) enables the
    ''' geometry servers of the server settings: ACME's clock, as the servers measure it, shows, and
    ''' Tools offers to disable them until the popup has disabled them.
    ''' </summary>
    <Fact>
    Public Sub LeadingIndicatorShowsTheGeometryServersClock()
        Dim nGateway As Integer = FreePort()
        Dim oGeometry As New GeometryServer.CGeometryServer
        oGeometry.Start(nGateway, FreePort(), 200)
        WaitForListener(nGateway)
        SaveWeb("ServerScans", "SRV1", "127.0.0.1")
        SaveWeb("ServerScans", "PORT1", CStr(nGateway))
        Converted().mnuPopupColumnsCompClick()
        Try
            ' The right button on ACME's leading indicator cell.
            Dim oRow As DataGridViewRow = ACME()
            GetType(DataGridView).GetMethod("OnCellMouseClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(FocusList(),
                {New DataGridViewCellMouseEventArgs(FocusList().Columns("Comp").Index, oRow.Index, 0, 0, New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0))})
            Dim oPopup As ContextMenuStrip = Program.Main().mnuPopupLeadingIndicator
            Assert.True(oPopup.Visible AndAlso oPopup.Items("mnuPopupLeadingIndicatorEnableGeometryServer").Visible)
            oPopup.Items("mnuPopupLeadingIndicatorEnableGeometryServer").PerformClick()

            Assert.True(WaitFor(Function() TypeOf ACME().Cells("Comp").Value Is Double AndAlso CDbl(ACME().Cells("Comp").Value) <> 0, 20), LoggedErrors())
            Assert.True(Program.Main().mnuToolsDisableGeometryServer.Available)
        Finally
            Converted().mnuPopupLeadingIndicatorDisableGeometryServerClick()
            Converted().mnuPopupColumnsCompClick()
            oGeometry.Stop()
        End Try
        Assert.Null(VTProcess110.modMain.goServerScans)
        Assert.False(Program.Main().mnuToolsDisableGeometryServer.Available)
    End Sub

    ''' <summary>
    ''' Playback popup > Start Game (Instructor): the session's settings, the profile sent to the
    ''' trading simulator's server, the game on the paper broker's game account from its date.
    ''' </summary>
    <Fact>
    Public Sub InstructorGameStartsASimulatorSession()
        Dim nData As Integer = FreePort()
        Dim nPort As Integer = StartServer("TradingSimulatorServer.exe", "", nData & " """ & Path.Combine(Path.GetTempPath(), "simulator-" & Guid.NewGuid().ToString("N")) & """")
        SaveWeb("TradingSimulatorServer", "UploadTradingSimulatorURL", "http://127.0.0.1:" & nData & "/UploadTradingSessionData.aspx")
        File.WriteAllText(Path.Combine(msDir, "ServerRouting.ini"), "[TradingSimulator]" & vbCrLf & "ForceServer=127.0.0.1:" & nPort & vbCrLf)
        Dim colMessages As New List(Of String)
        WhenShown(Function(f) TypeOf f Is TradingSimulator.frmGetGameSettingsInstructor, Sub(f)
                                                                                             Ctl(f, "txtSessionName").Text = "Class"
                                                                                             CType(Ctl(f, "cmdOK"), Button).PerformClick()
                                                                                         End Sub)
        Dim oMessages As Timer = MessageBoxes(colMessages)
        Try
            Converted().mnuPopupPlaybackStartGameModeClick()
            Assert.Equal(enuMode.GAME_MODE, goGlobals.Mode)
            Assert.Contains("Trading Simulator", colMessages.Single())
        Finally
            Converted().mnuPopupTransformMultiplierEndSimulationClick()
            oMessages.Dispose()
        End Try
        Assert.Equal(enuMode.REAL_MODE, goGlobals.Mode)
    End Sub

    ''' <summary>
    ''' A strategy upload (the strategy editor's) signs in with the user of the data settings, which
    ''' Edit > Data Settings hands on; the signals server takes it.
    ''' </summary>
    <Fact>
    Public Sub StrategyUploadSignsInWithTheDataSettingsUser()
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "signals-" & Guid.NewGuid().ToString("N"))
        Dim nData As Integer = FreePort()
        StartServer("StrategyRunnerServer.exe", "PublisherPort", nData & " """ & sFolder & """")
        SaveWeb("SignalsServer", "UploadStrategyURL", "http://127.0.0.1:" & nData & "/UploadStrategy.aspx")
        goGlobals.goIni.SaveData("Data Settings", "OmniData_Username", "uploader")
        Dim colMessages As New List(Of String)
        Dim oMessages As Timer = MessageBoxes(colMessages)
        Try
            ChooseWithDialog(Of CyraLia.frmDataSettings)(Item("mnuEditDataSettings"), Sub(f) CType(Ctl(f, "cmdOk"), Button).PerformClick())
            Dim sStrategy As String = Path.Combine(sFolder, "Example.ots")
            Directory.CreateDirectory(sFolder)
            File.WriteAllBytes(sStrategy, {1, 2, 3})
            Assert.Equal(1, goStrategyRunnerManager.UploadStrategy(sStrategy, "Example", "", "", goProfile.ProfileDatabase, Path.Combine(msDir, "VBA"), False, New String() {},
                                                                   "<StrategyInfo Name=""Example"" Periodicity=""Daily"" Direction=""Long""/>"))
        Finally
            oMessages.Dispose()
            goGlobals.goIni.SaveData("Data Settings", "OmniData_Username", "trader")
        End Try
        Assert.Empty(colMessages)
        Assert.Single(Directory.GetFiles(sFolder, "Example.zip", SearchOption.AllDirectories))
    End Sub

    ''' <summary>The start registers the program's folder under its App Paths key, where VCheck finds the files it compares.</summary>
    <Fact>
    Public Sub StartRegistersTheProgramFolderForTheVersionChecker()
        Using oKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\" & Path.GetFileName(Application.ExecutablePath))
            Assert.Equal(msDir, CStr(oKey.GetValue("Path")))
        End Using
    End Sub

End Class
