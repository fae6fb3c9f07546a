Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports StrategyRunner
Imports TELDAREL
Imports Xunit

''' <summary>
''' 098's StrategyRunnerAPI against the signals server's stand-in, reached through ServerRouting.ini
''' [EliteTrader] ForceServer after the gateway login, as 004's CStrategyRunnerManager starts it
''' (mode dmAuto); the upload page comes from VTWeb.INI [SignalsServer] UploadStrategyURL.
''' </summary>
Public Class StrategyRunnerTests
    Implements IDisposable, IClassFixture(Of StrategyRunnerTests.CServer)

    Public NotInheritable Class CServer
        Inherits StandInServer

        Public Sub New()
            MyBase.New("StrategyRunnerServer.exe")
        End Sub

        Protected Overrides Function Arguments() As String
            Return Port & " " & DataPort & " " & Folder
        End Function
    End Class

    Private ReadOnly moServer As CServer
    Private ReadOnly moFolder As ProgramFolder
    Private ReadOnly moAPI As New StrategyRunnerAPI

    Public Sub New(ByVal oServer As CServer)
        moServer = oServer
        moFolder = New ProgramFolder("[EliteTrader]" & vbCrLf & "ForceServer=127.0.0.1:" & oServer.Port & vbCrLf,
                                     "[SignalsServer]" & vbCrLf & "UploadStrategyURL=http://127.0.0.1:" & oServer.DataPort & "/UploadStrategy.aspx" & vbCrLf)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        moAPI.Dispose()
        moFolder.Dispose()
    End Sub

    ''' <summary>
    ''' Upload: the strategy and its profile zipped, posted to the upload page (the stand-in stores
    ''' the very bytes the client zipped), the strategy registered; finalized, it is the user's.
    ''' </summary>
    <Fact>
    Public Sub UploadedStrategyArrivesWholeAndBecomesTheUsers()
        Dim sStrategy As String = Path.Combine(moFolder.Dir, "Swing.ots")
        Dim sProfile As String = Path.Combine(moFolder.Dir, "Stocks.otp")
        File.WriteAllBytes(sStrategy, New Byte() {1, 2, 3, 4, 5})
        File.WriteAllText(sProfile, "profile")
        moAPI.Initialize("trader", "secret", "VelmeVik", "11.0", 30, modCommDataFeed.enuDataMode.dmAuto, "")

        Dim nId As Integer = moAPI.UploadStrategy(sStrategy, "Swing", sProfile, Path.Combine(moFolder.Dir, "VBA"), False, New String() {}, "<StrategyInfo Name=""Swing"" Periodicity=""Daily"" Direction=""Long""/>")
        moAPI.FinalyzeStrategyUpload(nId, "Swing", "Portfolio", False)

        Dim sSent As String = Path.Combine(moFolder.Dir, "StrategyRunner", "Temp", "Swing.zip")
        Assert.Equal(File.ReadAllBytes(sSent), File.ReadAllBytes(Path.Combine(moServer.Folder, moAPI.m_custNum.ToString(), "Swing.zip")))
        Using oZip As New ZipFile(sSent)
            Assert.Equal(New String() {"Strategies/Swing.ots", "Profiles/Swing.otp"}, oZip.Cast(Of ZipEntry).Select(Function(o) o.Name).ToArray())
        End Using
        Assert.True(ProgramFolder.PumpUntil(Function() moAPI.StrategyId("Swing") = nId))
        Assert.Equal("Long", moAPI.GetStrategy(nId).Direction)
    End Sub

    ''' <summary>
    ''' Upload with all the VBA code, as the program names the folder (AppPath & "\VBA"): the
    ''' strategy's own scripts come from the folder of its file's name, also where the name it gets
    ''' on the server differs.
    ''' </summary>
    <Fact>
    Public Sub UploadOfAllTheCodeTakesTheScriptsOfTheStrategysFile()
        Dim sStrategy As String = Path.Combine(moFolder.Dir, "Swing.ots")
        Dim sProfile As String = Path.Combine(moFolder.Dir, "Stocks.otp")
        File.WriteAllBytes(sStrategy, New Byte() {1, 2, 3})
        File.WriteAllText(sProfile, "profile")
        Directory.CreateDirectory(Path.Combine(moFolder.Dir, "VBA", "Strategies", "Swing"))
        File.WriteAllText(Path.Combine(moFolder.Dir, "VBA", "Strategies", "Swing", "Rule.txt"), "rule")
        moAPI.Initialize("trader", "secret", "VelmeVik", "11.0", 30, modCommDataFeed.enuDataMode.dmAuto, "")

        Assert.True(moAPI.UploadStrategy(sStrategy, "Swing Daily", sProfile, moFolder.Dir & "\VBA", True, New String() {}, "<StrategyInfo Name=""Swing Daily"" Periodicity=""Daily"" Direction=""Long""/>") > 0)

        Using oZip As New ZipFile(Path.Combine(moFolder.Dir, "StrategyRunner", "Temp", "Swing Daily.zip"))
            Assert.Equal(New String() {"Strategies/Swing Daily.ots", "Profiles/Swing Daily.otp", "VBA/Strategies/Swing/Rule.txt"}, oZip.Cast(Of ZipEntry).Select(Function(o) o.Name).ToArray())
        End Using
    End Sub

    ''' <summary>The server's refusal of a login is a bad-credentials error.</summary>
    <Fact>
    Public Sub RefusedLoginIsABadCredentialsError()
        moAPI.Initialize("", "secret", "VelmeVik", "11.0", 30, modCommDataFeed.enuDataMode.dmAuto, "")

        Dim oEx As Exception = Record.Exception(Sub() moAPI.Connect())

        Assert.True(StrategyRunnerAPI.IsBadCredentialsException(oEx), oEx.ToString())
        Assert.False(moAPI.Connected)
    End Sub

End Class
