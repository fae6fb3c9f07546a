Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports GatewayServer
Imports QuariVex
Imports TELDAREL
Imports VelnoMex
Imports ZenveLor

''' <summary>
''' A program folder in the temp folder, started as the program starts the OmniData library: the
''' vendors database and the empty symbols database from the program folder, Database\VTWeb.INI
''' naming the gateway stand-in (in this process), whose login names the distribution stand-in (a
''' program of its own, serving made history), the script IDE and the data manager the scans run
''' with, then CNSDataLib.Initialize and the download objects the launcher creates
''' (goOmniDataDownload, goOmniDataBatchDownload).
''' </summary>
Public Class COmniDataFolder
    Implements IDisposable

    Public Const COLLECTION As String = "OmniData folder"

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "QuariVex" & Guid.NewGuid().ToString("N"))
    Public ReadOnly DataRoot As String
    Public ReadOnly BatchDownload As New CBatchDownload
    ''' <summary>Whether the program's global scripts compiled at the start (the scan lists link to them), and the errors.</summary>
    Public GlobalCompiled As Boolean, GlobalErrors As String
    Private ReadOnly moGateway As New CGatewayServer
    Private ReadOnly moDistribution As Process

    Private Shared Function FreePort() As Integer
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        FreePort = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
    End Function

    Public Sub New()
        Dim sProgram As String = AppDomain.CurrentDomain.BaseDirectory
        Dim nGatewayPort As Integer = FreePort()
        Dim anPorts() As Integer = Array.ConvertAll(CGatewayServer.PortKeys, Function(sKey) FreePort())
        Dim nDistributionPort As Integer = anPorts(Array.IndexOf(CGatewayServer.PortKeys, "DistributionPort"))

        DataRoot = Path.Combine(Folder, "OmniData")
        Directory.CreateDirectory(Path.Combine(Folder, "Dlls"))
        Directory.CreateDirectory(Path.Combine(Folder, "Database"))
        Directory.CreateDirectory(DataRoot)
        File.Copy(Path.Combine(sProgram, "Vendors.otd"), Path.Combine(Folder, "Dlls", "Vendors.otd"))
        File.Copy(Path.Combine(sProgram, "_Stocks.OTD"), Path.Combine(Folder, "_Stocks.OTD"))
        File.WriteAllText(Path.Combine(Folder, "Database", "VTWeb.INI"), "[OmniData]" & vbCrLf & _
                          "Gateway1=127.0.0.1:" & nGatewayPort & vbCrLf & "EODSymbol1=127.0.0.1:" & nGatewayPort & vbCrLf & "EODBatch1=127.0.0.1:" & nGatewayPort & vbCrLf)
        modAppUtils.AppPath = Folder
        modOTError.InitError(Folder, "QuariVex.log")
        goGlobals = New CGlobals
        modUtilityMain.goWorld = CMadeWorld.Make()
        ' The profile's settings (the editor keeps its tree's expanded folders there), in memory.
        modUtilityMain.goProfileIni = New CIni()

        moDistribution = Process.Start(New ProcessStartInfo("mono", ControlChars.Quote & Path.Combine(sProgram, "OmniDataServer.exe") & ControlChars.Quote & " " & nDistributionPort) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        moDistribution.StandardOutput.ReadLine()
        moGateway.Start(nGatewayPort, anPorts)
        WaitForListener(nGatewayPort)
        WaitForListener(nDistributionPort)

        ' The script IDE and what the scans evaluate with, as the program starts them: the
        ' exchanges' trading calendars, the error log and busy cursor, the indicator library for
        ' the scripts, CIDE (goIDE), and the data manager (004) that makes the scans' data object.
        Directory.CreateDirectory(Path.Combine(Folder, "VBA", "Lists"))
        File.Copy(Path.Combine(sProgram, "ExchangeInfo.otd"), Path.Combine(Folder, "Database", "ExchangeInfo.otd"))
        Dim oTradePeriods As New VTExchangeMgr110.CTradePeriodMgr
        oTradePeriods.DefaultCountry = "US"
        oTradePeriods.DefaultExchange = "NASDAQ"
        oTradePeriods.InitializeADO(Folder & "\Database\ExchangeInfo.otd")
        modUtilityMain.goTradePeriodMgr = oTradePeriods
        Dim oBusy As New CBusy
        Call New CBaseLib().InitError(Folder, "QuariVex.log", oBusy, oBusy)
        Call New CBaseLib().InitSDK(AddressOf CreatePlottable, Nothing)
        Dim oIndicators As New VTIndi110.CIndicatorLib
        VTLanguage110._modIndicators._Initialize(oIndicators)
        Dim oIDE As New VTVBA110.CIDE()
        Dim sErrors As String = ""
        GlobalCompiled = oIDE.Compile(enuVBACompileProject.enuCompileGlobal, "", False, False, False, True, Date.MinValue, sErrors)
        GlobalErrors = sErrors

        Call New CNSDataLib().Initialize(Folder, DataRoot, New VTProcess110.CDPMgr, oIndicators, Nothing)
        Dim oDownload As New CEODNSData
        oDownload.Initialize("trader", "secret", 30, 1, 1)
        modUtilityMain.goOmniDataDownload = oDownload
        BatchDownload.Initialize(DataRoot, "trader", "secret", False)
        modUtilityMain.goOmniDataBatchDownload = BatchDownload
    End Sub

    ''' <summary>
    ''' The scans, as the program starts them for the stocks: the symbols database opened (copied
    ''' from the empty one when missing), then a new list manager that loads the lists.
    ''' </summary>
    Public Sub InitializeOmniScans()
        modDataGlobal.InitializeDataGlobals(False, False)
        Assert.True(modDataGlobal.InitializeOmniScans(enuSymbolType.enuSymbolTypeStock, True, True, False))
    End Sub

    ''' <summary>The indicator library's indicators; no plug-ins stand in this folder.</summary>
    Private Shared Function CreatePlottable(ByVal sProgID As String) As CPlottableBase
        Return CType(GetType(VTIndi110.CIndicatorLib).Assembly.CreateInstance(sProgID), CPlottableBase)
    End Function

    ''' <summary>The listeners open on threads of their own: wait until the port answers.</summary>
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

    Public Sub Dispose() Implements IDisposable.Dispose
        BatchDownload.Terminate()
        moGateway.Stop()
        moDistribution.Kill()
        moDistribution.WaitForExit()
        VTVBA110.goIDE.Dispose()
        ' QUARIVEX_KEEP_FOLDER=1 keeps the folder (its QuariVex.log) to look at after a run.
        If Environment.GetEnvironmentVariable("QUARIVEX_KEEP_FOLDER") Is Nothing Then Directory.Delete(Folder, True)
    End Sub

End Class

<CollectionDefinition(COmniDataFolder.COLLECTION)>
Public Class COmniDataFolderCollection
    Implements ICollectionFixture(Of COmniDataFolder)
End Class
