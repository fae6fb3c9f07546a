Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Serialization.Formatters
Imports ZenveLor.modOTError

Public Class CRemoting

    <CLSCompliant(False)> Public Shared Function InitializeRemoteChannel(ByVal nPort As Integer, ByVal bAllowRemoteRequests As Boolean, ByVal nServerLevel As TypeFilterLevel) As TcpChannel
        'NOTE: use the return value to eventually clean-up the remoting channels again
        Dim sNativeInfo As String = String.Empty

        Try
            Dim oChannel As TcpChannel
            Dim hashProperties As New Hashtable
            Dim oSinkProvider As BinaryClientFormatterSinkProvider
            Dim oServerSink As BinaryServerFormatterSinkProvider

            Try
                hashProperties("name") = "" 'Scope of remoting client is limited to this process.
                hashProperties("port") = nPort
                hashProperties("rejectRemoteRequests") = Not bAllowRemoteRequests

                oSinkProvider = New BinaryClientFormatterSinkProvider
                oServerSink = New BinaryServerFormatterSinkProvider
                oServerSink.TypeFilterLevel = nServerLevel
                oChannel = New TcpChannel(hashProperties, oSinkProvider, oServerSink)

                ChannelServices.RegisterChannel(oChannel)

                Return oChannel

            Catch exTcp As Exception
                LogError(exTcp, Err.Number, Err.Description & vbCrLf & "WARNING! Remoting applications (like OmniPilot) will not function properly.", True)
                Return Nothing
            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    <CLSCompliant(False)> Public Shared Sub TerminateRemoteChannel(ByVal oChannel As TcpChannel)
        'NOTE: free lock on service port and hereby free the assigned TCP-port, makes it possible to start a new local server/client
        '       at predefined local port.
        Dim sNativeInfo As String = String.Empty

        Try
            If (oChannel IsNot Nothing) Then
                oChannel.StopListening(Nothing)
                ChannelServices.UnregisterChannel(oChannel)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Shared Sub EnableCustomErrors()
        Dim sNativeInfo As String = String.Empty

        Try
            Dim oInfoField As System.Reflection.FieldInfo
            Dim oInfoEnum As System.Reflection.FieldInfo

            'this will actually CAUSE remoting exceptions by design...
            Dim oAsm As System.Reflection.Assembly
            Dim oHandlerType As Type
            Dim oEnumType As Type
            oAsm = System.Reflection.Assembly.GetAssembly(GetType(System.Runtime.Remoting.RemotingConfiguration))

            oHandlerType = oAsm.GetType("System.Runtime.Remoting.RemotingConfigHandler")
            oEnumType = oAsm.GetType("System.Runtime.Remoting.CustomErrorsModes")
            oInfoEnum = oEnumType.GetField("Off")
            oInfoField = oHandlerType.GetField("_errorMode", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Static)
            oInfoField.SetValue(Nothing, oInfoEnum.GetValue(Nothing))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            'NOTE: exception can occur when configuration from Windows/SxS/Public folder has been loaded before calling this sub.
            'WARNING: failed to enable custom errors. This is a configuration error and likely to be caused by a change
            '   in the CLR or its implementation! Application will continue to run, but expect custom error message in GUI...
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

End Class
