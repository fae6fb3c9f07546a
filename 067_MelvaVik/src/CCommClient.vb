' Ties one host and port to the connection handling of CCommBase and passes each connection event
' to the matching client callback on the protocol object in moProtocol. Initialize and Terminate
' wrap the base work with the protocol's client setup and teardown, in mirrored order.
' CreateClientConnection only builds a connection for the stored endpoint; ConnectConnection then
' hands it to the base processing. Each override wraps its work in the same filtered catch, which
' logs the exception with native stack detail and returns normally instead of rethrowing.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Imports ZenveLor.modOTError

''' <summary>
''' Client-side handler for one remote host and port. It creates the connections, has its polls
''' connect them, and forwards connection, disconnection, error and data events to the protocol's
''' client callbacks.
''' </summary>
<ComVisible(False)> Public Class CCommClient
    Inherits CCommBase

    ''' <summary>
    ''' Host and port are set once in the constructor and read only by CreateClientConnection, so
    ''' every connection made here targets the same endpoint.
    ''' </summary>
    Private msHost As String
    Private mnPort As Integer

    '-----------------------------------------
    Public Sub New(ByVal oProtocol As CProtocolBase, ByVal sHost As String, ByVal nPort As Integer, ByVal nMaxConnPolls As Integer, ByVal nMaxConnPerPoll As Integer)
        MyBase.New(oProtocol, True, nMaxConnPolls, nMaxConnPerPoll)
        msHost = sHost
        mnPort = nPort
    End Sub
    '-----------------------------------------
    Public Overrides Sub Initialize()
        Dim sNativeInfo As String = String.Empty
        Try
            ' The protocol's client side is set up before the base initializes. Terminate undoes
            ' the two in reverse order, base first and protocol last.
            moProtocol.InitializeClientProtocol()
            MyBase.Initialize()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' The When filter runs before the stack unwinds, while GetExceptionPointers still
            ' refers to this exception, and supplies the native text in sNativeInfo. If the filter
            ' returns False, the exception passes on to the caller. Once caught, it is logged and
            ' not rethrown, so Initialize returns as if it had succeeded.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    '-----------------------------------------
    Public Overrides Sub Terminate()
        Dim sNativeInfo As String = String.Empty
        Try
            MyBase.Terminate()
            moProtocol.TerminateClientProtocol()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    '-----------------------------------------
    ''' <summary>
    ''' A new, not yet connected connection to the host and port; ConnectConnection connects it.
    ''' </summary>
    Public Function CreateClientConnection(ByVal bUseBinaryData As Boolean, ByVal bKeepAlive As Boolean, ByVal bMustSendTimeUpdate As Boolean) As CConnection
        Dim oConnection As CConnection

        ' Nothing here registers the connection with the base class; the caller holds it until it
        ' passes it to ConnectConnection.
        oConnection = New CConnection(moProtocol.PerfCategory, CConnection.EndPoint(msHost, mnPort))
        oConnection.UseBinaryData = bUseBinaryData
        oConnection.KeepAlive = bKeepAlive
        oConnection.MustSendTimeUpdate = bMustSendTimeUpdate
        CreateClientConnection = oConnection
    End Function
    '-----------------------------------------
    Public Sub ConnectConnection(ByVal oConnection As CConnection)
        ' Calls the base implementation directly and bypasses this class's ProcessNewConnection
        ' override. On this path OnClientConnectionConnected is not raised, and this class neither
        ' catches nor logs an exception.
        MyBase.ProcessNewConnection(oConnection)
    End Sub
    '-----------------------------------------
    Public Overrides Sub ProcessNewConnection(ByVal oConnection As CConnection)
        Dim sNativeInfo As String = String.Empty
        Try
            ' Base processing comes first. If it throws, the protocol's connected callback is
            ' skipped and the exception goes to the filter below.
            Call MyBase.ProcessNewConnection(oConnection)
            Call moProtocol.OnClientConnectionConnected(oConnection)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    '-----------------------------------------
    Public Overrides Sub ExpireConnection(ByVal oConnection As CConnection)
        Dim sNativeInfo As String = String.Empty
        Try
            ' Same order as on connect: the base expires the connection before the protocol learns
            ' of the disconnection.
            Call MyBase.ExpireConnection(oConnection)
            Call moProtocol.OnClientConnectionDisconnected(oConnection)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    '-----------------------------------------
    Public Overrides Sub ConnectionError(ByVal oConnection As CConnection, ByVal nError As ObviRia.enuNSError, ByVal sDescription As String)
        Dim sNativeInfo As String = String.Empty
        Try
            ' Unlike the connect and expire overrides, the error and data handlers do not call the
            ' base implementation; the protocol alone handles them.
            Call moProtocol.OnClientConnectionError(oConnection, nError, sDescription)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    '-----------------------------------------
    Public Overrides Sub ProcessData(ByVal oConnection As CConnection)
        Dim sNativeInfo As String = String.Empty
        Try
            Call moProtocol.ProcessClientData(oConnection)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    '-----------------------------------------
End Class
