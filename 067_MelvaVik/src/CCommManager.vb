' Keeps the machine's host name and resolved IP addresses, and tracks every CCommServer and
' CCommClient it creates in two ArrayLists. Initialize fills the host data. AddServerProtocol and
' AddClientProtocol build a comm object around a protocol, point the protocol's CommHandler at it,
' initialize it and keep it. The Remove methods and Terminate shut those objects down, drop them
' and force a garbage collection. Each public member wraps its work in an outer Try whose catch
' runs only when FilterNativeException accepts the exception; most also have an inner catch that
' logs any managed exception and returns normally.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Imports ObviRia.CFileLog

Public Class CCommManager

    ''' <summary>
    ''' Holds servers from AddServerProtocol; entries leave through RemoveServerProtocol or
    ''' Terminate.
    ''' </summary>
    Private mListCommServer As New ArrayList
    ''' <summary>
    ''' Holds clients from AddClientProtocol; entries leave through RemoveClientProtocol or
    ''' Terminate.
    ''' </summary>
    Private mListCommClient As New ArrayList
    Private msHostName As String
    ''' <summary>
    ''' One string per resolved address, in the order the resolver returned them; Nothing until
    ''' Initialize has resolved the host.
    ''' </summary>
    Private msLocalIP() As String

    '-----------------------------------------
    Public ReadOnly Property HostName() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                HostName = msHostName
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ' Runs only when FilterNativeException returns True, and the native details it
                ' reports go into the log; the property then returns Nothing, and any other
                ' exception leaves the property.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    '-----------------------------------------
    Default Public ReadOnly Property LocalIP(ByVal nAdapter As Integer) As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' nAdapter starts at 1, so LocalIP(1) returns msLocalIP(0). Zero, a value past the
                ' address count, or a call before Initialize throws into the filtered catch.
                LocalIP = msLocalIP(nAdapter - 1)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    '-----------------------------------------
    Public Sub Initialize()
        Dim sNativeInfo As String = String.Empty
        Try
            '--- Get local host IP addresses
            Dim i As Integer
            Dim objIPAddress As System.Net.IPAddress
            Dim objIPHostEntry As System.Net.IPHostEntry

            Try
                ' The host name is stored before resolving, so it stays set even when Resolve
                ' fails, and msLocalIP then keeps whatever it held before.
                msHostName = System.Net.Dns.GetHostName
                objIPHostEntry = System.Net.Dns.Resolve(msHostName)
                ' Sized to the address count, e.g. three addresses give indexes 0 to 2, read as
                ' LocalIP(1) to LocalIP(3).
                ReDim msLocalIP(objIPHostEntry.AddressList.Length - 1)
                For i = 0 To objIPHostEntry.AddressList.Length - 1
                    objIPAddress = objIPHostEntry.AddressList(i)
                    msLocalIP(i) = objIPAddress.ToString
                Next
            Catch e As Exception
                ' Failures are only logged, so callers get no error and must cope with LocalIP
                ' throwing or returning data from before.
                LogException(e)
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    '-----------------------------------------
    Public Sub Terminate()
        Dim sNativeInfo As String = String.Empty
        Try
            Dim i As Integer
            Dim oCommClient As CCommClient
            Dim oCommServer As CCommServer

            Try
                ' Clients are terminated before servers. An exception from any Terminate ends the
                ' loop, skips the remaining objects and the Clear calls, and is logged by the
                ' inner catch.
                For i = 0 To mListCommClient.Count - 1
                    oCommClient = CType(mListCommClient.Item(i), CCommClient)
                    oCommClient.Terminate()
                Next
                mListCommClient.Clear()

                For i = 0 To mListCommServer.Count - 1
                    oCommServer = CType(mListCommServer.Item(i), CCommServer)
                    oCommServer.Terminate()
                Next
                mListCommServer.Clear()

                ' Forcing a collection and waiting for finalizers lets the released comm objects
                ' be finalized before Terminate returns.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()

            Catch e As Exception
                LogException(e)
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    '-----------------------------------------
    Public Function AddServerProtocol( _
        ByVal oProtocol As CProtocolBase, _
        ByVal anAdapters() As Integer, _
        ByVal anPorts()() As Integer, _
        ByVal nMaxConnPolls As Integer, _
        ByVal nMaxConnPerPoll As Integer _
    ) As CCommServer
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oCommServer As CCommServer

            Try
                ' CommHandler is set before Initialize so the protocol is already linked when
                ' Initialize calls into it. The server joins the list only after Initialize
                ' returns without throwing.
                oCommServer = New CCommServer(oProtocol, anAdapters, anPorts, nMaxConnPolls, nMaxConnPerPoll)
                oProtocol.CommHandler = oCommServer
                oCommServer.Initialize()
                mListCommServer.Add(oCommServer)
            Catch e As Exception
                LogException(e)
                ' On failure the caller gets Nothing and the server is not tracked, though
                ' oProtocol.CommHandler still holds it if the failure came after that assignment.
                AddServerProtocol = Nothing
                ' Jumps past the assignment below so the Nothing result stands.
                GoTo Exit_Here
            End Try

            AddServerProtocol = oCommServer
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

Exit_Here:
        Exit Function
    End Function
    '-----------------------------------------
    Public Sub RemoveServerProtocol(ByVal oCommServer As CCommServer)
        Dim sNativeInfo As String = String.Empty
        Try
            Try
                oCommServer.Terminate()
                ' ArrayList.Remove drops the first matching entry and does nothing if the server
                ' is absent. It is skipped when Terminate throws.
                mListCommServer.Remove(oCommServer)
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            Catch e As Exception
                LogException(e)
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    '-----------------------------------------
    Public Function AddClientProtocol( _
        ByVal oProtocol As CProtocolBase, _
        ByVal sHost As String, _
        ByVal nPort As Integer, _
        ByVal nMaxConnPolls As Integer, _
        ByVal nMaxConnPerPoll As Integer _
    ) As CCommClient
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oCommClient As CCommClient

            Try
                ' Same order as AddServerProtocol: link the protocol, initialize, then track the
                ' client only when that succeeded.
                oCommClient = New CCommClient(oProtocol, sHost, nPort, nMaxConnPolls, nMaxConnPerPoll)
                oProtocol.CommHandler = oCommClient
                oCommClient.Initialize()
                mListCommClient.Add(oCommClient)
            Catch e As Exception
                LogException(e)
                AddClientProtocol = Nothing
                GoTo Exit_Here
            End Try

            AddClientProtocol = oCommClient
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

Exit_Here:
        Exit Function
    End Function
    '-----------------------------------------
    Public Sub RemoveClientProtocol(ByVal oCommClient As CCommClient)
        Dim sNativeInfo As String = String.Empty
        Try
            Try
                oCommClient.Terminate()
                ' Skipped when Terminate throws, leaving the client in the list.
                mListCommClient.Remove(oCommClient)
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            Catch e As Exception
                LogException(e)
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    '=========================================
    Private Function Key(ByVal sHost As String, ByVal nPort As Integer) As String
        ' Joins host and port with a bar, e.g. "srv" and 8080 give "srv|8080".
        Key = sHost & "|" & nPort.ToString
    End Function
    '-----------------------------------------
End Class
