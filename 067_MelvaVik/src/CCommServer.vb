' Server side of the comm layer: a CCommBase subclass that owns one CListener per network adapter
' and passes connection events to its protocol's server callbacks. Initialize prepares the
' protocol, starts each listener, then the base; Terminate runs those steps in reverse.
' New-connection and expiry events get base handling first and then reach the protocol, while
' errors and incoming data go straight to the protocol. Each method logs exceptions accepted by
' FilterNativeException, and any other exception propagates to the caller.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Imports ZenveLor.modOTError

<ComVisible(False)> Public Class CCommServer
    Inherits CCommBase

    ''' <summary>
    ''' Matches the constructor's anAdapters by position: element i serves anAdapters(i) with the
    ''' ports in anPorts(i).
    ''' </summary>
    Private maoListeners() As CListener

    '-----------------------------------------
    ''' <summary>
    ''' One listener per adapter; anPorts(i) holds the ports listened on at anAdapters(i).
    ''' </summary>
    Public Sub New(ByVal oProtocol As CProtocolBase, ByVal anAdapters() As Integer, ByVal anPorts()() As Integer, ByVal nMaxConnPolls As Integer, ByVal nMaxConnPerPoll As Integer)
        MyBase.New(oProtocol, False, nMaxConnPolls, nMaxConnPerPoll)
        Dim i As Integer

        ' anPorts needs at least as many entries as anAdapters, or the loop throws out of the
        ' constructor; an empty anAdapters gives no listeners. E.g. anAdapters {1, 2} with anPorts
        ' {{80}, {81, 82}} gives one listener on adapter 1 for port 80 and one on adapter 2 for
        ' ports 81 and 82.
        ReDim maoListeners(anAdapters.Length - 1)
        For i = 0 To anAdapters.Length - 1
            maoListeners(i) = New CListener(Me, anAdapters(i), anPorts(i))
        Next
    End Sub
    '-----------------------------------------
    Default Public ReadOnly Property Adapter(ByVal nIndex As Integer) As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' nIndex counts listeners from 0, unlike CCommManager.LocalIP, which starts at 1.
                Adapter = maoListeners(nIndex).Adapter
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    '-----------------------------------------
    Public ReadOnly Property Ports(ByVal nIndex As Integer) As Integer()
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Returns what the listener reports for its ports, with the same zero-based index
                ' as Adapter.
                Ports = maoListeners(nIndex).Ports
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    '-----------------------------------------
    Public Overrides Sub Initialize()
        Dim sNativeInfo As String = String.Empty
        Try
            Dim i As Integer

            ' The protocol's server setup runs before any listener starts, so it is done before a
            ' connection can be accepted.
            moProtocol.InitializeServerProtocol()
            For i = 0 To maoListeners.Length - 1
                maoListeners(i).StartListen()
            Next
            ' The base is initialized only after every listener has started; a throw from
            ' StartListen skips it.
            MyBase.Initialize()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    '-----------------------------------------
    Public Overrides Sub Terminate()
        Dim sNativeInfo As String = String.Empty
        Try
            Dim i As Integer

            ' Reverses Initialize: base first, then listeners, then the protocol. A throw from one
            ' StopListen skips the remaining listeners and the protocol's teardown.
            MyBase.Terminate()
            For i = 0 To maoListeners.Length - 1
                maoListeners(i).StopListen()
            Next
            moProtocol.TerminateServerProtocol()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    '-----------------------------------------
    Public Overrides Sub ProcessNewConnection(ByVal oConnection As CConnection)
        Dim sNativeInfo As String = String.Empty
        Try
            ' The base handles the connection before the protocol's OnNewServerConnection sees it.
            Call MyBase.ProcessNewConnection(oConnection)
            Call moProtocol.OnNewServerConnection(oConnection)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    '-----------------------------------------
    Public Overrides Sub ExpireConnection(ByVal oConnection As CConnection)
        Dim sNativeInfo As String = String.Empty
        Try
            ' The base expires the connection before the protocol is told it disconnected.
            Call MyBase.ExpireConnection(oConnection)
            Call moProtocol.OnServerConnectionDisconnected(oConnection)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    '-----------------------------------------
    Public Overrides Sub ConnectionError(ByVal oConnection As CConnection, ByVal nError As ObviRia.enuNSError, ByVal sDescription As String)
        Dim sNativeInfo As String = String.Empty
        Try
            ' No base call here: the error code and description go straight to the protocol.
            Call moProtocol.OnServerConnectionError(oConnection, nError, sDescription)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    '-----------------------------------------
    Public Overrides Sub ProcessData(ByVal oConnection As CConnection)
        Dim sNativeInfo As String = String.Empty
        Try
            ' Received data is left for the protocol's ProcessServerData to read; this class does
            ' not touch it.
            Call moProtocol.ProcessServerData(oConnection)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    '-----------------------------------------
End Class
