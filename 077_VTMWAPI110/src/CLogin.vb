' Manages the login to a gateway server over a connection run by the base connection handler. When
' the base reports the connection as connected, a login request is queued. Incoming packets are
' then dispatched by type: login responses, error notes and time updates. A successful login
' stores a session cookie plus server addresses, ports and cookies, and reports the connection to
' the API object. After login, DoEvents acts as a watchdog that disconnects when time updates stop
' arriving. Initialize, Terminate, ProcessClientData and DoEvents each take the writer side of one
' lock, so none of them runs at the same time as another.
Imports System.Threading
Imports ObviRia.CFileLog
Imports MelvaVik
Imports ObviRia

' CLogin handles the login process 
' Not really a communication but rather an initial step. At this stage all messages received
'   from a server are handled directly
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class CLogin
    Inherits CConnectionHandler
     

    'Connection properties
    Private msHost As String
    Private mnPort As Integer
    Private mnTimeout As Integer
    Private mnService As enuScanService

    'login properties
    Private msUser As String
    Private msPassword As String
    ''' <summary>
    ''' mbLogedOn records whether the first login response succeeded; mbLogingOn is true while a
    ''' login request is waiting for its answer, and DoEvents skips its watchdog during that time.
    ''' </summary>
    Private mbLogedOn As Boolean
    Private mbLogingOn As Boolean
    Private mnLogonStatus As enuNSError
    Private mdLogonStarted As Date

    ''' <summary>
    ''' Session cookie from a successful login response; it is sent with the logoff packet and reset
    ''' to 0 on each login and logout.
    ''' </summary>
    Private mnCookie As Integer
    ''' <summary>
    ''' Refreshed on successful login, on each time update and on reconnect; DoEvents measures the
    ''' watchdog interval from it.
    ''' </summary>
    Private mdLastTimeUpdate As Date

    ' Update server informaiton
    Private msUpdServerAddress As String
    Private manUpdServerPorts() As Integer
    Private mnUpdServerCookie As Integer

    ' History server information
    Private msHistServerAddress As String
    Private manHistServerPorts() As Integer
    Private mnHistServerCookie As Integer

    ''' <summary>
    ''' Only writer locks are taken, so the lock works as a plain mutual-exclusion lock.
    ''' </summary>
    Private moConnLock As New ReaderWriterLock

    Public Sub New(ByVal oCommManager As CCommManager, ByVal oAPI As CServerScanAPI)
        MyBase.New(oCommManager, oAPI, "GatewayAPI")
    End Sub

    Public ReadOnly Property LogedOn() As Boolean
        Get
            LogedOn = mbLogedOn
        End Get
    End Property

    Public ReadOnly Property LogingOn() As Boolean
        Get
            LogingOn = mbLogingOn
        End Get
    End Property

    Public ReadOnly Property LogonStatus() As enuNSError
        Get
            LogonStatus = mnLogonStatus
        End Get
    End Property

    Public ReadOnly Property Cookie() As Integer
        Get
            Cookie = mnCookie
        End Get
    End Property

    Public ReadOnly Property ConnectTimeout() As Integer
        Get
            ConnectTimeout = mnTimeout
        End Get
    End Property

    Public ReadOnly Property UpdServerAddress() As String
        Get
            UpdServerAddress = msUpdServerAddress
        End Get
    End Property

    Public ReadOnly Property UpdServerPorts() As Integer()
        Get
            UpdServerPorts = manUpdServerPorts
        End Get
    End Property

    Public ReadOnly Property UpdServerCookie() As Integer
        Get
            UpdServerCookie = mnUpdServerCookie
        End Get
    End Property

    Public ReadOnly Property HistServerAddress() As String
        Get
            HistServerAddress = msHistServerAddress
        End Get
    End Property

    Public ReadOnly Property HistServerPorts() As Integer()
        Get
            HistServerPorts = manHistServerPorts
        End Get
    End Property

    Public ReadOnly Property HistServerCookie() As Integer
        Get
            HistServerCookie = mnHistServerCookie
        End Get
    End Property

    ''' <summary>
    ''' Stores the host, port, timeout, service and credentials that Connect, Reconnect and Login
    ''' read later, and clears the logged-on flag under the lock.
    ''' </summary>
    Overloads Sub Initialize(ByRef sHost As String, ByVal nPort As Integer, ByVal nTimeout As Integer, ByVal nService As enuScanService, ByVal sUser As String, ByVal sPassword As String)
        msHost = sHost
        mnPort = nPort
        mnTimeout = nTimeout
        mnService = nService
        msUser = sUser
        msPassword = sPassword

        Try
            ' A timeout of -1 waits indefinitely for the lock.
            moConnLock.AcquireWriterLock(-1)

            mbLogedOn = False

            MyBase.Initialize(sHost, nPort, 1000)

            moConnLock.ReleaseWriterLock()

        Catch ex As Exception
            ' The release is guarded because the exception may be thrown before the lock is
            ' acquired or after it has already been released.
            If moConnLock.IsWriterLockHeld Then moConnLock.ReleaseWriterLock()
            LogException(ex)
        End Try

    End Sub

    Overrides Sub Terminate()
        If Not mbInitialized Then Exit Sub

        Try
            moConnLock.AcquireWriterLock(-1)

            ' The logoff is sent only for an established session with no login in flight; the
            ' connection is then cancelled and there is a 500 ms pause before the base closes the
            ' connections.
            If mbLogedOn And mbConnected And Not mbLogingOn Then
                Logout()

                moConnection.Cancel()
                System.Threading.Thread.Sleep(500)
            End If

            'Close the connections
            MyBase.Terminate()

            moConnLock.ReleaseWriterLock()

        Catch ex As Exception
            If moConnLock.IsWriterLockHeld Then moConnLock.ReleaseWriterLock()
            LogException(ex)
        End Try

    End Sub

    Overrides Sub Connect()
        MyBase.Connect()
        moConnection.ConnectTimeout = mnTimeout
    End Sub

    ''' <summary>
    ''' Marking a login as in progress stops DoEvents from timing out the session before the new
    ''' login response arrives. Resetting the timestamp restarts the watchdog interval.
    ''' </summary>
    Overrides Sub Reconnect()
        MyBase.Reconnect()
        moConnection.ConnectTimeout = mnTimeout
        mdLastTimeUpdate = Now
        mbLogingOn = True
    End Sub

    Public Overrides Sub ProcessClientData(ByVal oConnection As MelvaVik.CConnection)
        Dim oData As CBinaryData

        Try
            moConnLock.AcquireWriterLock(-1)

            If Not moConnection Is Nothing Then
                ' Drains every queued packet in one call; packet types other than the three listed
                ' are read and ignored.
                Do While oConnection.GetInput(oData, True)
                    Select Case oData.Type
                        Case enuNSPacketType.Login2_Resp
                            ProcessLoginResponse(oData)
                        Case enuNSPacketType.Error_Note
                            ProcessErrorResponse(oData)
                        Case enuNSPacketType.Time_Update
                            ProcessTimeUpdateResponse(oData)
                    End Select
                Loop
            End If

            moConnLock.ReleaseWriterLock()

        Catch ex As Exception
            If moConnLock.IsWriterLockHeld Then moConnLock.ReleaseWriterLock()
            LogException(ex)
        End Try

    End Sub


    Public Overrides Sub DoEvents(ByVal oThread As ObviRia.CThread)
        ' The watchdog runs only for a logged-on session with no login pending.
        If Not mbLogedOn Or mbLogingOn Then Exit Sub

        Try
            moConnLock.AcquireWriterLock(-1)

            If Not moConnection Is Nothing Then
                ' For example, with the last update at 10:00:00, a check at 10:00:30 gives 30 and
                ' keeps the connection, while a check at 10:00:31 gives 31 and disconnects with a
                ' timeout.
                If DateDiff(DateInterval.Second, mdLastTimeUpdate, Now) > 30 Then
                    If mbConnected Then
                        Disconnect()
                        moAPI.OnConnectionDisconnected(Me, enuNSError.enuTimeout)
                    End If
                End If
            End If

            moConnLock.ReleaseWriterLock()

        Catch ex As Exception
            If moConnLock.IsWriterLockHeld Then moConnLock.ReleaseWriterLock()
            LogException(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the login request from the credentials and requested service stored by Initialize and
    ''' queues it. The cookie is cleared until the response supplies a new one.
    ''' </summary>
    Private Sub Login()
        Dim oData As New CBinaryData
        mbLogingOn = True
        mnCookie = 0

        ' The connect timeout is reapplied here only before the first successful login.
        If Not mbLogedOn Then
            moConnection.ConnectTimeout = mnTimeout
        End If

        With oData
            .Type = enuNSPacketType.Login2_Req
            .SetString(enuNSFields.Login_User, msUser)
            .SetString(enuNSFields.Login_Password, msPassword)
            .SetShort(enuNSFields.Login_RequestedScanServices, CShort(mnService))
            .SetString(enuNSFields.Login_AccountID, "VELMEVIK")
            .SetInt(enuNSFields.Login_ClientVersion, 20030101)
        End With

        moConnection.QueueOutput(oData)

    End Sub

    ''' <summary>
    ''' Called only from Terminate while the writer lock is held. It queues the logoff with the
    ''' current cookie and then clears all session flags locally.
    ''' </summary>
    Private Sub Logout()
        Dim oData As New CBinaryData

        With oData
            .Type = enuNSPacketType.Ex_Logoff
            .SetInt(enuNSFields.Logoff_Cookie, mnCookie)
        End With

        moConnection.QueueOutput(oData)
        mnCookie = 0

        mbLogingOn = False
        mbLogedOn = False
        mbConnected = False

    End Sub

    ''' <summary>
    ''' Only the first response decides mbLogedOn, because once it is true it stays true across
    ''' reconnects. A failed first login raises the logon event but does not report a disconnection.
    ''' A failed later login, such as after Reconnect, reports a disconnection with the error code
    ''' instead.
    ''' </summary>
    Private Sub ProcessLoginResponse(ByVal oData As CBinaryData)
        Dim nError As enuNSError = oData.GetByte(enuNSFields.Login_ErrorIndicator)

        If Not mbLogedOn Then
            mbLogedOn = (nError = enuNSError.enuNoError)
            mnLogonStatus = nError
            If nError <> enuNSError.enuNoError Then moAPI.RaiseLogon(nError)
        End If

        If nError = enuNSError.enuNoError Then
            mnCookie = oData.GetInt(enuNSFields.Login_Cookie)

            'updating information
            msUpdServerAddress = oData.GetString(enuNSFields.Login_ActiveServerAddress)
            manUpdServerPorts = oData.GetIntArray(enuNSFields.Login_ActivePortsList)
            mnUpdServerCookie = oData.GetInt(enuNSFields.Login_FilterCookie)

            'history information
            msHistServerAddress = oData.GetString(enuNSFields.Login_ActiveServerAddress)
            manHistServerPorts = oData.GetIntArray(enuNSFields.Login_ActivePortsList)
            mnHistServerCookie = oData.GetInt(enuNSFields.Login_FilterCookie)

            ' The API is notified before mbConnected is set.
            moAPI.OnConnectionConnected(Me)
            mbConnected = True
            mdLastTimeUpdate = Now
        Else
            If mbLogedOn Then
                moAPI.OnConnectionDisconnected(Me, nError)
            End If
        End If


        ' Clearing this lets DoEvents resume its watchdog checks.
        mbLogingOn = False
    End Sub


    Private Sub ProcessTimeUpdateResponse(ByVal oData As CBinaryData)
        ' The server time is converted to local time before it is raised to the API.
        Dim dDate As Date = oData.GetDate(enuNSFields.TimeUpdate_ServerTime).ToLocalTime
        moAPI.RaiseServerTimeUpdate(dDate)
        mdLastTimeUpdate = Now
    End Sub


    ''' <summary>
    ''' Every error note is reported both as an error and as a disconnection with the same code.
    ''' mbLogedOn is left unchanged.
    ''' </summary>
    Private Sub ProcessErrorResponse(ByVal oData As CBinaryData)
        Dim nError As enuNSError = oData.GetByte(enuNSFields.Error_Number)
        Dim sErrorText As String = oData.GetString(enuNSFields.Error_Text)

        moAPI.RaiseError(nError, sErrorText)
        moAPI.OnConnectionDisconnected(Me, nError)
        mbLogingOn = False
    End Sub

    Public Overrides Sub OnClientConnectionConnected(ByVal oConnection As MelvaVik.CConnection)
        MyBase.OnClientConnectionConnected(oConnection)
        ' The login request is queued as soon as the base has handled the connect event.
        Login()
        LogInfo("MWAPI", "Connection to Gateway server succeeded.")
    End Sub

    Public Overrides Sub OnClientConnectionDisconnected(ByVal oConnection As MelvaVik.CConnection)
        MyBase.OnClientConnectionDisconnected(oConnection)
        ' Clears any pending login so it does not keep DoEvents suspended after the link drops.
        mbLogingOn = False
    End Sub
End Class
