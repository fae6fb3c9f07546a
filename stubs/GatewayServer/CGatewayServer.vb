' Stand-in for the gateway server that 006's CGatewayConn logs in to: a sign-in service, not
' rebuilt. It runs on the project's own socket framework (067) and packets (038), on the address of
' the appSettings key ListenHost (127.0.0.1). A login that gives a user name is signed in with a
' session cookie; the reply names this machine in each server list (distribution, RTScan, OmniVest,
' analytics, signals, OmniVest publisher) at the port of that list's appSettings key, grants no
' entitlement and carries no administrator message. A login without a user name is refused. The
' notification request is answered; the logout is taken.

Option Strict Off
Option Explicit On

Imports MelvaVik
Imports ObviRia
Imports TELDAREL

Public Class CGatewayServer

    ''' <summary>
    ''' The appSettings keys of the server lists' ports, and the reply's fields of each list: its
    ''' hosts, cookies and ports (as CGatewayConn.Login reads them).
    ''' </summary>
    Public Shared ReadOnly PortKeys() As String = {"DistributionPort", "RTScanPort", "OmniVestPort", "AnalyticsPort", "SignalsPort", "PublisherPort"}
    Friend Shared ReadOnly ListFields(,) As Byte = {{9, 10, 11}, {26, 27, 28}, {30, 31, 32}, {33, 34, 35}, {36, 37, 38}, {39, 40, 41}}

    Private moCommManager As CCommManager

    ''' <summary>
    ''' Listens on nPort; anPorts are the ports of the server lists, in the order of PortKeys.
    ''' </summary>
    Public Sub Start(ByVal nPort As Integer, ByVal anPorts() As Integer)
        CFileLog.Initialize("", "GatewayServer.log")
        CThreadPool.Initialize("", 15000)
        moCommManager = New CCommManager
        moCommManager.Initialize()
        moCommManager.AddServerProtocol(New CGatewayProtocol(moCommManager, anPorts), New Integer() {1}, New Integer()() {New Integer() {nPort}}, 1, 50)
    End Sub

    Public Sub [Stop]()
        moCommManager.Terminate()
        CThreadPool.Terminate()
        CFileLog.Terminate()
    End Sub

    Public Shared Sub Main()
        Dim oServer As New CGatewayServer

        oServer.Start(CAppConfig.GetInt("appSettings", "GatewayPort", 7710), Array.ConvertAll(PortKeys, Function(sKey) CAppConfig.GetInt("appSettings", sKey, 0)))
        Console.WriteLine("Gateway server on {0}:{1}.", CGatewayProtocol.ListenHost, CAppConfig.GetInt("appSettings", "GatewayPort", 7710))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Class

Friend Class CGatewayProtocol
    Inherits CProtocolBase

    Private manPorts() As Integer
    Private mnLastCookie As Integer

    Public Sub New(ByVal oCommManager As CCommManager, ByVal anPorts() As Integer)
        MyBase.New(oCommManager, "", "Gateway")
        manPorts = anPorts
    End Sub

    Public Shared ReadOnly Property ListenHost() As String
        Get
            Return CAppConfig.GetString("appSettings", "ListenHost", Net.Dns.GetHostName)
        End Get
    End Property

    Public Overrides Sub ProcessServerData(ByVal oConnection As CConnection)
        Dim oData As CBinaryData = Nothing
        Dim oReply As CBinaryData

        Do While oConnection.GetInput(oData, True)
            oReply = New CBinaryData
            Select Case oData.Type
                Case enuPType.enuLogin
                    oReply.Type = enuPType.enuLogin
                    If VelnoMex.modCommGlobal.DecryptTripleDES(oData.GetByteArray(1)).Length = 0 Then
                        oReply.SetByte(20, enuNSError.enuInvalidUserPassword)
                    Else
                        Dim nCookie As Integer = Threading.Interlocked.Increment(mnLastCookie)
                        oReply.SetByte(20, enuNSError.enuNoError)
                        oReply.SetInt(8, nCookie)
                        For i As Integer = 0 To manPorts.Length - 1
                            oReply.SetStringArray(CGatewayServer.ListFields(i, 0), New String() {ListenHost})
                            oReply.SetIntArray(CGatewayServer.ListFields(i, 1), New Integer() {nCookie})
                            oReply.SetIntArray(CGatewayServer.ListFields(i, 2), New Integer() {manPorts(i)})
                        Next
                        ' No administrator message: id, title, text, display flag, frequency.
                        oReply.SetInt(16, 0)
                        oReply.SetString(15, "")
                        oReply.SetString(17, "")
                        oReply.SetByte(18, 0)
                        oReply.SetByte(19, 0)
                        ' No entitlement.
                        oReply.SetString(24, "")
                    End If
                    oConnection.QueueOutput(oReply)

                Case enuPType.enuGetNotifications
                    oReply.Type = enuPType.enuNotifications
                    oReply.SetDate(1, Now)
                    oConnection.QueueOutput(oReply)
            End Select
        Loop
    End Sub

End Class
