Option Strict Off
Option Explicit On

''' <summary>
''' The state the OmniData download's routines share: the login, the connections to the gateway and
''' to a distribution server, and the process status that IOTProcessV2 reports.
''' </summary>
Partial Public Class CEODNSData

    Private mbInitialized As Boolean
    Private msUser As String = ""
    Private msPassword As String = ""
    Private mnTimeout As TimeSpan
    Private mnNumRetries As Integer
    Private mnNumLoginRetries As Integer
    Private mbGenerateRunTimeErrors As Boolean

    Private moGateConn As New CGatewayConn
    Private moLoginResult As CGatewayConn.CLoginResult
    Private moDistrConn As New CDistributionConn
    Private mbConnected As Boolean
    Private masDistrServers() As String = New String() {}
    Private manDistrPorts() As Integer = New Integer() {}
    Private manDistrCookies() As Integer = New Integer() {}

    Private mbProcessPending As Boolean
    Private mbCanceled As Boolean
    Private moProcessResult As Object
    Private msStatusMessage As String = ""

End Class
