' Sends image bytes to a separately running SignalWatch Live process over .NET Remoting on
' localhost. RegisterChannel registers the TCP channel the remoting proxy travels over.
' SendImageAsynch runs SendImage on a delegate thread while WaitForResult polls and pumps messages
' for up to ten seconds. SendImage reads the listening port from the current user's registry
' through GetPort, builds an ISWLiveControl proxy at that URL and forwards the bytes.
Option Explicit On
Option Strict On

Imports Microsoft.VisualBasic
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Collections
Imports SWLiveControl
Imports Microsoft.Win32
Imports ZenveLor

Public Class CSWLiveAppComm

    Private Const BASE_URL As String = "TCP://localhost:"
    Private Const APP_NAME As String = "/CSWLiveControl"
    Private Const SW_PRODUCT_NAME As String = "SignalWatch Live"
    ''' <summary>
    ''' Serves as seconds for the overall wait in SendImageAsynch and as milliseconds for each sleep
    ''' in WaitForResult.
    ''' </summary>
    Private Const TIME_OUT As Integer = 10

    Private moRemoteChannel As TcpChannel

    Sub RegisterChannel()

        Dim sNativeStack As String = String.Empty

        Try
            ' Registering the channel
            Dim oServerProv As BinaryServerFormatterSinkProvider = New BinaryServerFormatterSinkProvider
            Dim oClientProv As BinaryClientFormatterSinkProvider = New BinaryClientFormatterSinkProvider
            Dim oProps As IDictionary = New Hashtable

            ' Low limits which types the server-side binary formatter will deserialize.
            oServerProv.TypeFilterLevel = TypeFilterLevel.Low

            ' Port 0 lets the system pick a free listening port, and rejectRemoteRequests makes
            ' the channel accept requests only from the local machine.
            oProps("port") = 0
            oProps("rejectRemoteRequests") = True

            moRemoteChannel = New TcpChannel(oProps, oClientProv, oServerProv)
            ChannelServices.RegisterChannel(moRemoteChannel, False)

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub

    Public Sub SendImageAsynch(ByVal abData As Byte())

        Dim sNativeStack As String = String.Empty
        Try

            Dim del As New del_SendImageAsych(AddressOf SendImage)
            ' BeginInvoke runs SendImage on a thread-pool thread with no callback or state, so
            ' completion is learned only by polling.
            Dim ar As IAsyncResult = del.BeginInvoke(abData, Nothing, Nothing)

            WaitForResult(ar, TimeSpan.FromSeconds(TIME_OUT))

            ' After the ten-second window, IsCompleted is tested directly instead of
            ' WaitForResult's return; both mean the same here.
            If Not ar.IsCompleted Then
                MsgBox(TL("SignalWatch Live application communication is down, please restart SignalWatch Live."), MsgBoxStyle.Information, TL("Connection failed"))
            End If

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub

    Sub SendImage(ByVal abData As Byte())

        Dim sNativeStack As String = String.Empty
        Try
            Dim oHandler As ISWLiveControl
            Dim sPort As String = GetPort()

            ' GetPort yields "" when the key is missing or empty, and CStr of a missing value
            ' yields Nothing, so both cases are tested.
            If (sPort IsNot Nothing AndAlso sPort.Length > 0) Then
                ' GetObject only builds the proxy; the server is first contacted by the SendImage
                ' call, so connection errors surface there.
                oHandler = CType(Activator.GetObject(GetType(ISWLiveControl), BASE_URL & sPort & APP_NAME), ISWLiveControl)
                oHandler.SendImage(abData)
            Else
                MsgBox(TL("Connection failed, ensure SignalWatch Live is running."), MsgBoxStyle.Information, TL("Connection failed"))
            End If
        Catch oEx As RemotingTimeoutException
            MsgBox(TL("SignalWatch Live application communication is down, please restart SignalWatch Live."), MsgBoxStyle.Information, TL("SignalWatch Live Communication Failure"))
        Catch oEx As RemotingException
            MsgBox(TL("SignalWatch Live application communication is down, please restart SignalWatch Live."), MsgBoxStyle.Information, TL("SignalWatch Live Communication Failure"))
        Catch oEx As ServerException
            MsgBox(TL("SignalWatch Live application communication is down, please restart SignalWatch Live."), MsgBoxStyle.Information, TL("SignalWatch Live Communication Failure"))
        Catch oSockEx As Net.Sockets.SocketException
            MsgBox(TL("SignalWatch Live application communication is down, please restart SignalWatch Live."), MsgBoxStyle.Information, TL("SignalWatch Live Communication Failure"))
        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Private Function GetPort() As String
        Dim moRootKey As RegistryKey, moSubKey As RegistryKey
        Dim sPort As String = ""

        moRootKey = Registry.CurrentUser.OpenSubKey("SOFTWARE", True)

        ' A missing product key makes moSubKey Nothing; the resulting exception is caught and
        ' logged, and "" is returned.
        Try
            moSubKey = moRootKey.OpenSubKey(SW_PRODUCT_NAME, True)

            ' With no values at all the port stays "".
            If moSubKey.ValueCount > 0 Then
                ' Read ControlPort
                sPort = CStr(moSubKey.GetValue("ControlPort"))
            End If

            moSubKey.Close()
        Catch ex As Exception
            Log(String.Format("Could not get '{0}' channel's port!", SW_PRODUCT_NAME))
        End Try

        If moRootKey IsNot Nothing Then moRootKey.Close()

        Return sPort
    End Function

    Private Function WaitForResult(ByVal oResult As IAsyncResult, ByVal nTimeout As TimeSpan) As Boolean
        Try
            Dim dtStart As DateTime = Date.Now

            Do
                If oResult.IsCompleted Then
                    Return True
                ElseIf nTimeout < DateTime.Now.Subtract(dtStart) Then
                    Log(String.Format("Timed out waiting for remoting response."))
                    Return False
                End If
                ' Each pass sleeps TIME_OUT milliseconds, so a 10-second timeout means roughly a
                ' thousand polls.
                System.Threading.Thread.Sleep(TIME_OUT)

                ' Pumping messages keeps the calling UI responsive during the wait, using
                ' goProcess when it is set.
                If (Not goProcess Is Nothing) Then
                    goProcess.DoEvents(True)
                Else
                    System.Windows.Forms.Application.DoEvents()
                End If
            Loop
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Delegate Sub del_SendOrderAsynch(ByVal tOrderInfo As ISWLiveControl.TypeOrderInfo)
    Private Delegate Sub del_SendPositionAsych(ByVal tPositionInfo As ISWLiveControl.TypePositionInfo)
    ''' <summary>
    ''' Matches SendImage's signature so SendImageAsynch can BeginInvoke it.
    ''' </summary>
    Private Delegate Sub del_SendImageAsych(ByVal abData As Byte())

End Class
