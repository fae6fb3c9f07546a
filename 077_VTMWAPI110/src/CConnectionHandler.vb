' Base class for one client connection that a comm manager owns. Initialize registers a client
' protocol with the manager and must run before Connect, because CreateConnection uses
' moCommClient. Connect and Reconnect create and start a connection, while Disconnect and
' Terminate cancel it. mbConnected becomes True only in the connected callback; Disconnect and the
' disconnect and error callbacks clear it, and the callbacks also report to moAPI. Initialize,
' Terminate, Connect and Disconnect hold the object's monitor, but Cancel and the callbacks do
' not.
Imports MelvaVik
Imports ObviRia
Imports ObviRia.modBinTools
Imports ZenveLor.modOTError
Imports System.Net.Sockets
Imports System.Threading
Imports System.Runtime.InteropServices

<ComVisible(False)> _
Friend MustInherit Class CConnectionHandler
Inherits CProtocolBase

   Protected moAPI As CServerScanAPI
   Protected moCommClient As CCommClient
   Protected moConnection As CConnection

   Protected mbConnected As Boolean
   Protected mbInitialized As Boolean

   Public Sub New(ByVal oCommManager As CCommManager, ByVal oAPI As CServerScanAPI, ByVal sName As String)
      MyBase.New(oCommManager, "", sName)

      moAPI = oAPI
   End Sub

   Public ReadOnly Property Connection() As CConnection
      Get
         Connection = moConnection
      End Get
   End Property

   Public ReadOnly Property Connected() As Boolean
      Get
         Connected = mbConnected
      End Get
   End Property

   Public Overridable Sub Initialize(ByVal sHost As String, ByVal nPort As Integer, ByVal nTimer As Integer)
      Monitor.Enter(Me)

      ' Calling Initialize again first removes the earlier client, so the handler keeps only one
      ' registered client protocol.
      If Not moCommClient Is Nothing Then moCommManager.RemoveClientProtocol(moCommClient)

      moCommClient = moCommManager.AddClientProtocol(Me, sHost, nPort, 2, 20)

      ' An nTimer of zero or less leaves the client timer off.
      If nTimer > 0 Then moCommClient.StartTimer(nTimer)

      mbInitialized = True

      Monitor.Exit(Me)
   End Sub

   Public Overridable Sub Terminate()
      Monitor.Enter(Me)

      If Not moConnection Is Nothing Then DestroyConnection()

      If Not moCommClient Is Nothing Then
         moCommManager.RemoveClientProtocol(moCommClient)
      End If

      mbInitialized = False

      Monitor.Exit(Me)
   End Sub

   Public Overridable Sub Connect()
      Monitor.Enter(Me)

      CreateConnection(0)

      Monitor.Exit(Me)
   End Sub

   Public Overridable Sub Disconnect()
      Monitor.Enter(Me)

      If Not moConnection Is Nothing Then DestroyConnection()

      ' mbConnected is cleared here directly, without waiting for a disconnect callback.
      mbConnected = False

      Monitor.Exit(Me)
   End Sub

   Public Overridable Sub Cancel()
      ' Cancel does not take the monitor, so it does not wait for a Connect or Disconnect running
      ' on another thread.
      If Not moConnection Is Nothing Then moConnection.Cancel()
   End Sub

   Public Overridable Sub Reconnect()
      ' Disconnect releases the monitor before Reconnect takes it again, so another thread can act
      ' between the two steps.
      Disconnect()

      Monitor.Enter(Me)
      ' Disconnect has cleared mbConnected; only OnClientConnectionConnected sets it back to True.
      CreateConnection(5)
      Monitor.Exit(Me)
   End Sub

   Public Overrides Sub OnClientConnectionConnected(ByVal oConnection As CConnection)
      mbConnected = True
   End Sub

   Public Overrides Sub OnClientConnectionDisconnected(ByVal oConnection As CConnection)
      mbConnected = False

      ' This callback carries no error code, so enuUnknown is reported.
      moAPI.OnConnectionDisconnected(Me, enuNSError.enuUnknown)
   End Sub

   Public Overrides Sub OnClientConnectionError(ByVal oConnection As MelvaVik.CConnection, ByVal nError As ObviRia.enuNSError, ByVal sDescription As String)
      mbConnected = False

      ' The error is raised first, then the same code goes with the disconnect report.
      moAPI.RaiseError(nError, sDescription)
      moAPI.OnConnectionDisconnected(Me, nError)
   End Sub

   Protected Sub CreateConnection(ByVal nDelayConnect As Integer)
      moConnection = moCommClient.CreateClientConnection(False, False, False)

      ' Every connection gets a ReconnectInterval of 5. Only DelayConnect differs: 0 from Connect
      ' and 5 from Reconnect.
      moConnection.ReconnectInterval = 5
      moConnection.DelayConnect = nDelayConnect

      moCommClient.ConnectConnection(moConnection)
   End Sub

   Protected Sub DestroyConnection()
      ' Callers check that moConnection is not Nothing first. The connection is cancelled and
      ' keep-alive is turned off before the handler drops its reference.
      moConnection.Cancel()
      moConnection.KeepAlive = False

      moConnection = Nothing
   End Sub

End Class
