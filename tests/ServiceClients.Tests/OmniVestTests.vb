Imports OmniVest
Imports Xunit

''' <summary>
''' 094's OmniVestAPI and OmniVestPublisherAPI against the OmniVest servers' stand-in, reached
''' through ServerRouting.ini [OmniVest] ForceServer after the gateway login.
''' </summary>
Public Class OmniVestTests
    Implements IDisposable, IClassFixture(Of OmniVestTests.CServer), IClassFixture(Of OmniVestTests.CNewerServer)

    Public Class CServer
        Inherits StandInServer

        Public Sub New()
            MyBase.New("OmniVestServer.exe")
        End Sub

        Protected Overrides Function Arguments() As String
            Return Port.ToString()
        End Function
    End Class

    ''' <summary>A server that takes no client older than 11.4.</summary>
    Public NotInheritable Class CNewerServer
        Inherits CServer

        Protected Overrides Function Arguments() As String
            Return Port & " 11.4.0.0"
        End Function
    End Class

    Private ReadOnly moServer As CServer
    Private ReadOnly moNewerServer As CNewerServer
    Private moFolder As ProgramFolder

    Public Sub New(ByVal oServer As CServer, ByVal oNewerServer As CNewerServer)
        moServer = oServer
        moNewerServer = oNewerServer
    End Sub

    Private Sub UseServer(ByVal oServer As CServer)
        moFolder = New ProgramFolder("[OmniVest]" & vbCrLf & "ForceServer=127.0.0.1:" & oServer.Port & vbCrLf, "")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        moFolder.Dispose()
    End Sub

    ''' <summary>
    ''' The trading-account client signs in: the user's account comes with the login. The API is
    ''' dropped without Disconnect, whose Close of the duplex channel Mono lets run out a minute.
    ''' </summary>
    <Fact>
    Public Sub OmniVestAPIConnectsAndLogsIn()
        UseServer(moServer)
        Dim oAPI As New OmniVestAPI
        oAPI.Initialize("trader", "secret", "VelmeVik", "11.0", 30, "", False, False, False)
        Try
            oAPI.Connect()

            Assert.True(oAPI.Connected)
            Assert.Equal("trader", oAPI.Accounts.Single().Name)
        Finally
            oAPI.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub PublisherAPIConnectsAndLogsIn()
        UseServer(moServer)
        Dim oAPI As New OmniVestPublisherAPI
        oAPI.Initialize("trader", "secret", "VelmeVik", "11.0", 30, "")
        Try
            oAPI.Connect()

            Assert.True(oAPI.Connected)
            Assert.Equal("trader", oAPI.Accounts.Single().Name)
        Finally
            oAPI.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The client's own version (11.3.36) below the server's lowest is refused before the login, as
    ''' a communication error.
    ''' </summary>
    <Fact>
    Public Sub OutdatedClientMustUpgrade()
        UseServer(moNewerServer)
        Dim oAPI As New OmniVestPublisherAPI
        oAPI.Initialize("trader", "secret", "VelmeVik", "11.0", 30, "")
        Try
            Dim oEx As Exception = Record.Exception(Sub() oAPI.Connect())

            Assert.IsType(Of TELDAREL.Services.ForcedUpgradeException)(oEx)
            Assert.True(OmniVestPublisherAPI.IsCommunicationException(oEx))
            Assert.False(oAPI.Connected)
        Finally
            oAPI.Dispose()
        End Try
    End Sub

End Class
