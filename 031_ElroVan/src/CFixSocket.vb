' Wraps a caller-supplied TcpClient: it applies send and receive timeouts, connects it, and gives
' byte-level read and write access plus connection and remote-address queries. The calls must
' follow an order. Connect must succeed before CreateStream. CreateStream must run before
' DataAvailable, Write or Read. All of these share the one stream field, which Close clears.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading 
Imports ZenveLor.modEnum

Public Class CFixSocket
    ' thread suspension timeouts (ms)...
    Private Const SLEEPREAD As Integer = 5              ' delay in socket read thread
    Private Const SLEEPINTERNALREAD As Integer = 5      ' delay in internal socket read thread
    Private Const SLEEPWRITE As Integer = 5             ' delay in socket write thread
    Private Const SLEEPCONNECT As Integer = 50          ' default

    Dim moSocket As System.Net.Sockets.TcpClient
    Dim moSocketStream As System.Net.Sockets.NetworkStream

    ''' <summary>
    ''' The two timeouts are in milliseconds and set at once on the client. With the standard
    ''' TcpClient, 0 or -1 means wait indefinitely.
    ''' </summary>
    Friend Sub New(ByVal oTCPClient As TcpClient, ByVal nSocketSendTimeout As Integer, ByVal nSocketReceiveTimeout As Integer)
        moSocket = oTCPClient
        moSocket.SendTimeout = nSocketSendTimeout
        moSocket.ReceiveTimeout = nSocketReceiveTimeout
    End Sub

    ''' <summary>
    ''' GetStream throws if the client is not connected, so call this only after Connect.
    ''' </summary>
    Friend Sub CreateStream()
        moSocketStream = moSocket.GetStream()
    End Sub

    Friend Sub Connect(ByVal sIPAddress As String, _
                             ByVal nPort As Integer)

        moSocket.Connect(sIPAddress, nPort)

    End Sub

    Friend Sub Close()

        ' Close does nothing until CreateStream has run, and then the client itself is not closed.
        ' Clearing the field makes a second Close a no-op.
        If Not (moSocketStream Is Nothing) Then
            moSocket.Close()
            moSocketStream.Close()
            moSocketStream.Dispose()
            moSocketStream = Nothing
        End If

    End Sub


    ' ===================================================================
    Friend Function Connected() As Boolean
        Connected = False

        ' TcpClient.Connected reports the state as of the last I/O, so a dropped peer may still
        ' read as connected.
        If moSocket Is Nothing Then
            Connected = False
        ElseIf False = moSocket.Connected Then
            Connected = False
        Else
            Connected = True
        End If

    End Function

    ' ===================================================================
    Friend Function RemoteIPAddress() As String
        RemoteIPAddress = ""

        If Not (moSocket Is Nothing) Then
            If Not (moSocket.Client Is Nothing) _
                    AndAlso (moSocket.Client.Connected) _
                    AndAlso Not (moSocket.Client.RemoteEndPoint Is Nothing) Then
                RemoteIPAddress = moSocket.Client.RemoteEndPoint.ToString
            End If
        End If

    End Function

    ' ===================================================================
    Friend Function RemoteIPAddressPure() As String
        RemoteIPAddressPure = ""

        If Not (moSocket Is Nothing) Then
            If Not (moSocket.Client Is Nothing) _
                    AndAlso (moSocket.Client.Connected) _
                    AndAlso Not (moSocket.Client.RemoteEndPoint Is Nothing) Then
                RemoteIPAddressPure = (CType(moSocket.Client.RemoteEndPoint, IPEndPoint)).Address.ToString
            End If
        End If

    End Function

    ' ===================================================================
    Friend Function DataAvailable() As Boolean
        DataAvailable = False

        ' This returns False before CreateStream or after Close, rather than throwing.
        If Not (moSocketStream Is Nothing) Then
            DataAvailable = moSocketStream.DataAvailable
        End If

    End Function

    ' ===================================================================
    Friend Sub Write(ByVal abData() As Byte, _
                            ByVal nOffset As Integer, _
                            ByVal nSize As Integer)

        moSocketStream.Write(abData, nOffset, nSize)

    End Sub

    ' ===================================================================
    Friend Function Read(ByVal abData() As Byte, _
                            ByVal nOffset As Integer, _
                            ByVal nSize As Integer) As Integer

        ' The return value may be smaller than nSize, and 0 means the remote side closed the
        ' connection.
        Return moSocketStream.Read(abData, nOffset, nSize)

    End Function

End Class
