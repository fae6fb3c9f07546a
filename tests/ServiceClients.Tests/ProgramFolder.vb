Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports GatewayServer

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A program folder of its own for a test, with the globals, the error log and the progress object
''' handed in as the program's launcher does (the last two through CBaseLib), and the gateway's
''' stand-in on 127.0.0.1: the folder's Database\VTWeb.INI names the gateway; ServerRouting.ini
''' and VTWeb.INI point the service clients at their servers' stand-ins.
''' </summary>
Public NotInheritable Class ProgramFolder
    Implements IDisposable

    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "serviceclients-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly moGateway As New CGatewayServer

    Public Shared Function FreePort() As Integer
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        FreePort = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
    End Function

    ''' <summary>sRouting and sWeb: the lines of ServerRouting.ini and of VTWeb.INI beside [OmniData].</summary>
    Public Sub New(ByVal sRouting As String, ByVal sWeb As String)
        Dim nGatewayPort As Integer = FreePort()

        Directory.CreateDirectory(Path.Combine(Dir, "Database"))
        File.WriteAllText(Path.Combine(Dir, "Database", "VTWeb.INI"), "[OmniData]" & vbCrLf & "Gateway1=127.0.0.1:" & nGatewayPort & vbCrLf & sWeb)
        File.WriteAllText(Path.Combine(Dir, "ServerRouting.ini"), sRouting)
        VelnoMex.modAppUtils.AppPath = Dir
        VelnoMex.modUtilityMain.goGlobals = New VelnoMex.CGlobals
        Dim oBusy As New VelnoMex.CBusy
        Call New ZenveLor.CBaseLib().InitError(Dir, "ServiceClients.log", oBusy, oBusy)
        moGateway.Start(nGatewayPort, Array.ConvertAll(CGatewayServer.PortKeys, Function(sKey) FreePort()))
        ' The socket framework opens its listeners on threads of its own: wait until the port answers.
        For nTry As Integer = 1 To 100
            Try
                Using oClient As New TcpClient("127.0.0.1", nGatewayPort)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ''' <summary>Lets the window messages that a client posts to its thread (the server's callbacks) run until bDone.</summary>
    Public Shared Function PumpUntil(ByVal bDone As Func(Of Boolean)) As Boolean
        Dim dEnd As Date = Now.AddSeconds(30)
        Do Until bDone()
            If Now > dEnd Then Return False
            Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        moGateway.Stop()
    End Sub

End Class

''' <summary>
''' A server's stand-in, run as its own program for a test class (Mono's WCF listener can fail on a
''' thread of its own after it is closed, which would end the process that hosts it): Arguments
''' gives its command line from Port, DataPort (its upload page) and Folder (where it stores).
''' </summary>
Public MustInherit Class StandInServer
    Implements IDisposable

    Public ReadOnly Port As Integer = ProgramFolder.FreePort()
    Public ReadOnly DataPort As Integer = ProgramFolder.FreePort()
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "standin-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly moProcess As Process

    Protected Sub New(ByVal sProgram As String)
        moProcess = Process.Start(New ProcessStartInfo("mono", ControlChars.Quote & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sProgram) & ControlChars.Quote & " " & Arguments()) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        moProcess.StandardOutput.ReadLine()
    End Sub

    Protected MustOverride Function Arguments() As String

    Public Sub Dispose() Implements IDisposable.Dispose
        moProcess.Kill()
        moProcess.WaitForExit()
    End Sub
End Class
