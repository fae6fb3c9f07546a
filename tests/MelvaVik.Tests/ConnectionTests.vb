Imports System.Linq
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports MelvaVik
Imports ObviRia
Imports Xunit

''' <summary>
''' A client and a server protocol of the connection framework, joined by CCommManager on
''' 127.0.0.1 (App.config's ListenHost): the client sends a packet once connected, the server
''' protocol answers it.
''' </summary>
Public Class ConnectionTests

    ''' <summary>
    ''' Answers a packet with one of the next type: the sum of its integers and its text in capitals.
    ''' After answering "bye" it closes the connection.
    ''' </summary>
    Private Class CSumServer
        Inherits CProtocolBase

        Public Sub New(ByVal oCommManager As CCommManager)
            MyBase.New(oCommManager, "", "SumServer")
        End Sub

        Public Overrides Sub ProcessServerData(ByVal oConnection As CConnection)
            Dim oData As CBinaryData = Nothing
            Do While oConnection.GetInput(oData, True)
                Dim oReply As New CBinaryData
                oReply.Type = CByte(oData.Type + 1)
                oReply.SetInt(1, oData.GetIntArray(1).Sum())
                oReply.SetString(2, oData.GetString(2).ToUpper())
                oConnection.QueueOutput(oReply)
                If oData.GetString(2) = "bye" Then oConnection.DisconnectWhenFlushed = True
            Loop
        End Sub
    End Class

    Private Class CSumClient
        Inherits CProtocolBase

        Private msText As String
        Public Answer As CBinaryData
        Public ReadOnly Answered As New ManualResetEvent(False)
        Public ReadOnly Disconnected As New ManualResetEvent(False)

        Public Sub New(ByVal oCommManager As CCommManager, ByVal sText As String)
            MyBase.New(oCommManager, "", "SumClient")
            msText = sText
        End Sub

        Public Overrides Sub OnClientConnectionConnected(ByVal oConnection As CConnection)
            Dim oData As New CBinaryData
            oData.Type = 20
            oData.SetIntArray(1, New Integer() {1, 2, 3, 4})
            oData.SetString(2, msText)
            oConnection.QueueOutput(oData)
        End Sub

        Public Overrides Sub ProcessClientData(ByVal oConnection As CConnection)
            Dim oData As CBinaryData = Nothing
            Do While oConnection.GetInput(oData, True)
                Answer = oData
                Answered.Set()
            Loop
        End Sub

        Public Overrides Sub OnClientConnectionDisconnected(ByVal oConnection As CConnection)
            Disconnected.Set()
        End Sub
    End Class

    Private Shared Function FreePort() As Integer
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        FreePort = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
    End Function

    ''' <summary>
    ''' Runs a server and a client protocol on one port of 127.0.0.1 until the client has its answer.
    ''' </summary>
    Private Shared Function Exchange(ByVal sText As String) As CSumClient
        Dim nPort As Integer = FreePort()
        Dim oManager As New CCommManager
        Dim oClient As CSumClient
        Dim oCommClient As CCommClient

        CFileLog.Initialize("", "MelvaVik.Tests.log")
        CThreadPool.Initialize("", 15000)
        Try
            oManager.Initialize()
            Assert.NotNull(oManager.AddServerProtocol(New CSumServer(oManager), New Integer() {1}, New Integer()() {New Integer() {nPort}}, 1, 10))
            oClient = New CSumClient(oManager, sText)
            oCommClient = oManager.AddClientProtocol(oClient, "127.0.0.1", nPort, 1, 10)
            oCommClient.ConnectConnection(oCommClient.CreateClientConnection(False, False, False))

            Assert.True(oClient.Answered.WaitOne(20000), "no answer")
            If sText = "bye" Then Assert.True(oClient.Disconnected.WaitOne(20000), "the closed connection was not reported")
            Return oClient
        Finally
            oManager.Terminate()
            CThreadPool.Terminate()
            CFileLog.Terminate()
        End Try
    End Function

    <Fact>
    Public Sub ClientPacketIsAnsweredByTheServerProtocol()
        Dim oClient As CSumClient = Exchange("sum")

        Assert.Equal(CByte(21), oClient.Answer.Type)
        Assert.Equal(10, oClient.Answer.GetInt(1))
        Assert.Equal("SUM", oClient.Answer.GetString(2))
    End Sub

    ''' <summary>
    ''' The client protocol learns of a connection the server has closed, which is where the
    ''' service clients reconnect.
    ''' </summary>
    <Fact>
    Public Sub ConnectionClosedByTheServerIsReportedToTheClientProtocol()
        Dim oClient As CSumClient = Exchange("bye")

        Assert.Equal("BYE", oClient.Answer.GetString(2))
    End Sub

    ''' <summary>
    ''' A client connection that connects closes the socket its constructor made, and a blocking
    ''' SendFile of a file that cannot be opened leaves its socket blocking.
    ''' </summary>
    <Fact>
    Public Sub ClientConnectionClosesItsFirstSocketAndStaysBlocking()
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        Try
            Dim oConnection As New CConnection("", CConnection.EndPoint("127.0.0.1", CType(oListener.LocalEndpoint, IPEndPoint).Port))
            Dim oFirst As Socket = oConnection.Socket
            oConnection.Connect()
            Assert.Throws(Of ObjectDisposedException)(Function() oFirst.Available)
            Assert.True(oConnection.Socket.Blocking)

            Assert.ThrowsAny(Of Exception)(Sub() oConnection.SendFile(IO.Path.Combine(IO.Path.GetTempPath(), "no such file.dat"), False, True, Nothing))
            Assert.True(oConnection.Socket.Blocking)
        Finally
            oListener.Stop()
        End Try
    End Sub

End Class
