' Exposes a COM class that runs three server connections and turns their callbacks into client
' events: a gateway login, a distribution (update) feed and a history feed, all sharing one comm
' manager. Initialize clears any earlier session, starts a logon timeout timer and connects the
' login handler. When the login handler reports it is connected, the update and history handlers
' are started at the addresses it supplies. Once all three report connected, the logon and connect
' events fire. If the timer elapses first, everything is torn down and a timeout logon is
' reported. A lost connection tears down the feeds and reconnects through the login. Connect and
' disconnect work is serialized by locking on moLogin.
Option Explicit On
Option Strict On
Imports MelvaVik
Imports ObviRia
Imports ZenveLor
Imports ZenveLor.modOTError
Imports System.Runtime.InteropServices
Imports System.ComponentModel

''' <summary>
''' The three GUIDs are the ComClass class, interface and events identifiers that COM clients bind
''' to, so changing them breaks existing registrations.
''' </summary>
<ComClass("3B6CD1CB-EBE8-4EF1-B2AE-F63EFDBB003A", "A480F43B-7803-418D-853D-7CF43E9087F9", "6A84678E-71C3-4414-B739-6C89E23FA74E")> _
Public Class CServerScanAPI

  Public Const PRODUCT_NAME As String = "VELMEVIK"
  Public Const PRODUCT_VERSION As Integer = 20030101
  ''' <summary>
  ''' Passed to all three connection handlers at construction; it is initialized after them in
  ''' Initialize and terminated after them in Terminate.
  ''' </summary>
  Private moCommManager As CCommManager
  ''' <summary>
  ''' Logon timeout timer, rebuilt by each Initialize and dropped by Terminate; WithEvents wires it
  ''' to moTimer_Elapsed.
  ''' </summary>
  Private WithEvents moTimer As Timers.Timer
  Private moLogin As CLogin
  Private moGeometryUpd As CGeometryUpdate
  Private moGeometryHist As CGeometryHistory
  Private moListPC As SortedList
  ''' <summary>
  ''' Set early in Initialize, before any resource is set up, and cleared by Terminate; disconnect callbacks are ignored
  ''' while it is False.
  ''' </summary>
  Private mbInitialized As Boolean
  ''' <summary>
  ''' Set only through RaiseConnect and cleared by RaiseDisconnect, OnConnectionDisconnected and
  ''' Terminate; while False, every data, status and error event is dropped.
  ''' </summary>
  Private mbConnected As Boolean
  ''' <summary>
  ''' True only after RaiseLogon received enuNoError; OnConnectionDisconnected ignores losses until
  ''' then, leaving early failures to the timeout timer.
  ''' </summary>
  Private mbLoggedOn As Boolean


  ''' <summary>
  ''' Construction order matters: each handler receives the ones built before it, so history can
  ''' reach both the login and the update handler.
  ''' </summary>
  Public Sub New()
    MyBase.New()
    moCommManager = New CCommManager
    moLogin = New CLogin(moCommManager, Me)
    moGeometryUpd = New CGeometryUpdate(moCommManager, Me, moLogin)
    moGeometryHist = New CGeometryHistory(moCommManager, Me, moLogin, moGeometryUpd)
  End Sub

  Public Event OnLogon(ByVal nStatus As enuNSError)
  Public Event OnConnect()
  Public Event OnDisconnect(ByVal nError As enuNSError)
  Public Event OnError(ByVal nError As enuNSError, ByVal sDescription As String)
  Public Event OnStatusMessage(ByVal sMessage As String)
  Public Event OnServerTimeUpdate(ByVal dServerTime As Date)
  Public Event OnGeometryChange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oGeometryData As CGeometryData)
  Public Event OnClockChange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oClockData As CClockData)
  Public Event OnSymbolClockChange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oClockData As CSymbolClockData)
  Public Event OnGeometryHistory(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate As Date, ByVal oGeometryData As CGeometryData, ByVal oClockData As CSymbolClockData, ByVal bDateCompleted As Boolean)
  Public Event OnGeometryHistoryCompleted(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)


#Region "Properties"
  'Read only
  Public ReadOnly Property Connected(ByVal nService As enuScanService) As Boolean
    Get
      Dim _nativeException As String = String.Empty
      Try
        ' One flag covers all three connections, so nService does not change the result.
        Return mbConnected
      Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), _nativeException)
        ' The catch applies only when the When filter returns True; the native details collected
        ' into _nativeException are appended to the managed stack in the log.
        LogError(e, Err.Number, Err.Description, e.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + _nativeException, False)
      End Try
      ' Reached only after the filtered catch has logged a native exception.
      Return False
    End Get
  End Property
#End Region

#Region "Friend Procedures"

  ''' <summary>
  ''' Called back by each connection handler when it connects; the handler's type decides whether
  ''' the feeds are started or readiness is checked.
  ''' </summary>
  Friend Sub OnConnectionConnected(ByVal oConnHandler As CConnectionHandler)
    Try
      Threading.Monitor.Enter(moLogin)
      ' A login connection starts both feeds using the server addresses the login received, taking
      ' only the first port listed for each.
      If TypeOf oConnHandler Is CLogin Then
        With moLogin
          moGeometryUpd.Initialize(.UpdServerAddress, .UpdServerPorts(0))
          moGeometryUpd.Connect()
          moGeometryHist.Initialize(.HistServerAddress, .HistServerPorts(0))
          moGeometryHist.Connect()
        End With
      Else
        ' Events fire only when all three are up; for example, if update connects while history is
        ' still pending, nothing happens, and history's later callback raises them. Logon fires
        ' once per session, and RaiseConnect guards against a repeat.
        If moLogin.LogedOn And moGeometryUpd.Connected And moGeometryHist.Connected Then
          If Not mbLoggedOn Then
            RaiseLogon(enuNSError.enuNoError)
          End If
          RaiseConnect()
        End If
      End If
      Threading.Monitor.Exit(moLogin)
    Catch ex As Exception
      Threading.Monitor.Exit(moLogin)
      CFileLog.LogException(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Ignored before Initialize, after Terminate, or before a successful logon.
  ''' </summary>
  Friend Sub OnConnectionDisconnected(ByVal oConnHandler As CConnectionHandler, ByVal nError As enuNSError)
    If Not mbInitialized Or Not mbLoggedOn Then
      Exit Sub
    End If
    If mbConnected Then
      RaiseDisconnect(nError)
      mbConnected = False
    End If
    ' The log names the server by handler type, and any handler that is neither login nor update
    ' is reported as history.
    If TypeOf oConnHandler Is CLogin Then
      CFileLog.LogWarning("MWAPI", "Connection to Gateway server lost ({0})", nError)
    ElseIf TypeOf oConnHandler Is CGeometryUpdate Then
      CFileLog.LogWarning("MWAPI", "Connection to Distribution server lost ({0})", nError)
    Else
      CFileLog.LogWarning("MWAPI", "Connection to History server lost ({0})", nError)
    End If
    ' Both feeds are dropped and the login reconnects; its later connected callback rebuilds the
    ' feeds through OnConnectionConnected.
    Threading.Monitor.Enter(moLogin)
    Try
      moGeometryUpd.Disconnect()
      moGeometryHist.Disconnect()
      moLogin.Reconnect()
    Finally
      Threading.Monitor.Exit(moLogin)
    End Try
  End Sub

  Friend Sub RaiseLogon(ByVal nStatus As enuNSError)
    CFileLog.LogInfo("MWAPI", "Logon: status={0}", nStatus)
    ' Any status other than enuNoError leaves the session not logged on, so later disconnects are
    ' ignored.
    mbLoggedOn = (nStatus = enuNSError.enuNoError)
    ' The timer is stopped once an outcome is known, so a later timeout cannot report a second
    ' logon.
    moTimer.Enabled = False
    RaiseEvent OnLogon(nStatus)
  End Sub

  Friend Sub RaiseConnect()
    ' The guard makes repeat calls harmless and keeps OnConnect to once per connected period;
    ' RaiseDisconnect mirrors this.
    If Not mbConnected Then
      CFileLog.LogInfo("MWAPI", "Connect OK")
      mbConnected = True
      RaiseEvent OnConnect()
    End If
  End Sub

  Friend Sub RaiseDisconnect(ByVal nError As enuNSError)
    If mbConnected Then
      CFileLog.LogInfo("MWAPI", "Disconnected: Error={0}", nError)
      mbConnected = False
      RaiseEvent OnDisconnect(nError)
    End If
  End Sub

  Friend Sub RaiseServerTimeUpdate(ByVal dServerTime As Date)
    ' These raise methods all drop their event while not connected, so clients see no data or
    ' status before OnConnect or after OnDisconnect.
    If Not mbConnected Then
      Exit Sub
    End If
    RaiseEvent OnServerTimeUpdate(dServerTime)
  End Sub

  Friend Sub RaiseError(ByVal nError As enuNSError, ByVal sDescription As String)
    If Not mbConnected Then
      Exit Sub
    End If
    ' Errors are logged only when they are forwarded, so errors raised while disconnected leave no
    ' trace here.
    CFileLog.LogInfo("MWAPI", "Error: Number={0}, Desc={1}", nError, sDescription)
    RaiseEvent OnError(nError, sDescription)
  End Sub

  Friend Sub RaiseStatusMessage(ByVal sMessage As String)
    If Not mbConnected Then
      Exit Sub
    End If
    RaiseEvent OnStatusMessage(sMessage)
  End Sub

  Friend Sub RaiseGeometryChange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oGeometry As CGeometryData)
    If Not mbConnected Then
      Exit Sub
    End If
    RaiseEvent OnGeometryChange(nPeriodicity, nCompression, oGeometry)
  End Sub

  Friend Sub RaiseSymbolClockChange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef oClockData As CSymbolClockData)
    If Not mbConnected Then
      Exit Sub
    End If
    RaiseEvent OnSymbolClockChange(nPeriodicity, nCompression, oClockData)
  End Sub

  Friend Sub RaiseClockChange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oClock As CClockData)
    If Not mbConnected Then
      Exit Sub
    End If
    RaiseEvent OnClockChange(nPeriodicity, nCompression, oClock)
  End Sub

  Friend Sub RaiseGeometryHistoryCompleted(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
    If Not mbConnected Then
      Exit Sub
    End If
    RaiseEvent OnGeometryHistoryCompleted(nPeriodicity, nCompression)
  End Sub

  Friend Sub RaiseGeometryHistory(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate As Date, ByVal oGeometryData As CGeometryData, ByVal oClockData As CSymbolClockData, ByVal bDateCompleted As Boolean)
    If Not mbConnected Then
      Exit Sub
    End If
    RaiseEvent OnGeometryHistory(nPeriodicity, nCompression, dDate, oGeometryData, oClockData, bDateCompleted)
  End Sub

#End Region

#Region "Public Procedures"

  ''' <summary>
  ''' Only asServers(0) is used. An empty array throws, and the error is logged and rethrown to the
  ''' caller.
  ''' </summary>
  Public Sub Initialize(ByRef asServers() As String, ByVal nPort As Integer, ByVal nTimeout As Integer, ByVal nService As enuScanService, ByVal sUser As String, ByVal sPassword As String)
    Dim _nativeException As String = String.Empty
    ' Unexpected exception safety net.
    Try
      Try
        ' Clears any earlier session first, so calling Initialize twice restarts cleanly.
        Terminate()

        ' nTimeout is in seconds and the timer wants milliseconds, so 30 becomes 30000.
        moTimer = New Timers.Timer(nTimeout * 1000)
        ' The flag is set before any setup, so a failure partway through still lets Terminate tear
        ' down what was started.
        mbInitialized = True

        Call CThreadPool.Initialize("", 15000)

        Call moCommManager.Initialize()

        Call moLogin.Initialize(asServers(0), nPort, nTimeout, nService, sUser, sPassword)
        ' The timeout starts just before Connect, after the login handler has its settings.
        moTimer.Enabled = True
        Call moLogin.Connect()

      Catch ex As Exception
        CFileLog.LogException(ex)
        Throw ex
      End Try
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), _nativeException)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + _nativeException, False)
    End Try
  End Sub

  Public Sub Terminate()
    ' Inner exceptions are logged and swallowed. Only the native-exception filter path reaches the
    ' outer catch.
    Dim _nativeException As String = String.Empty
    ' Unexpected exception safety net.
    Try
      If mbInitialized Then

        Try
          moTimer.Stop()
          moTimer = Nothing
          ' Flags are cleared before the handlers are terminated, so disconnect callbacks raised
          ' during teardown are ignored and raise no events.
          mbConnected = False
          mbLoggedOn = False
          mbInitialized = False

          ' Handlers are stopped before the comm manager they share, and the thread pool goes
          ' last.
          Call moGeometryUpd.Terminate()
          Call moGeometryHist.Terminate()
          Call moLogin.Terminate()
          Call moCommManager.Terminate()

          Call CThreadPool.Terminate()
        Catch ex As Exception
          CFileLog.LogException(ex)
        End Try
      End If

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), _nativeException)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + _nativeException, False)
    End Try
  End Sub

  ''' <summary>
  ''' Each enuMeasure value is narrowed to a byte, so a value outside 0 to 255 throws
  ''' OverflowException, which is logged and rethrown.
  ''' </summary>
  Public Sub SetTransform(ByVal nTransformHeight As enuMeasure, ByVal nTransformRadius As enuMeasure, _
    ByVal nTransformBodyColor As enuMeasure, ByVal nTransformRoofColor As enuMeasure, _
    ByVal nTransformClockLeading As enuMeasure, ByVal nTransformClockTrend As enuMeasure)

    Dim _nativeException As String = String.Empty
    ' Unexpected exception safety net.
    Try
      Try
        Dim udtTransform As tTransformSettings
        udtTransform.byHeight = CType(nTransformHeight, Byte)
        udtTransform.byRadius = CType(nTransformRadius, Byte)
        udtTransform.byBodyColor = CType(nTransformBodyColor, Byte)
        udtTransform.byRoofColor = CType(nTransformRoofColor, Byte)
        udtTransform.byClockLeading = CType(nTransformClockLeading, Byte)
        udtTransform.byClockTrend = CType(nTransformClockTrend, Byte)

        ' Both feeds get the same settings, so live and historical data are transformed alike.
        Call moGeometryUpd.SetTransform(udtTransform)
        Call moGeometryHist.SetTransform(udtTransform)
      Catch ex As Exception
        CFileLog.LogException(ex)
        Throw ex
      End Try
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), _nativeException)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + _nativeException, False)
    End Try
  End Sub

  ''' <summary>
  ''' Passes the arrays through to the update handler, which alone tracks symbol registrations;
  ''' lCount says how many entries to use.
  ''' </summary>
  Public Sub RegisterSymbols(ByRef asSymbols() As String, ByRef asCountry() As String, ByRef asExchange() As String, _
    ByRef anSymbolType() As enuSymbolType, ByVal lCount As Integer, ByRef alId() As Integer)
    Dim _nativeException As String = String.Empty
    ' Unexpected exception safety net.
    Try
      Try
        Call moGeometryUpd.RegisterSymbols(asSymbols, asCountry, asExchange, anSymbolType, lCount, alId)
      Catch ex As Exception
        CFileLog.LogException(ex)
        Throw ex
      End Try
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), _nativeException)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + _nativeException, False)
    End Try
  End Sub

  Public Sub UnregisterSymbols(ByRef alId() As Integer, ByVal lCount As Integer)
    Dim _nativeException As String = String.Empty
    ' Unexpected exception safety net.
    Try
      Try
        Call moGeometryUpd.UnregisterSymbols(alId, lCount)
      Catch ex As Exception
        CFileLog.LogException(ex)
        Throw ex
      End Try
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), _nativeException)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + _nativeException, False)
    End Try
  End Sub

  Public Sub RegisterList(ByVal nList As ObviRia.enuScanList)
    Dim _nativeException As String = String.Empty
    ' Unexpected exception safety net.
    Try
      Try
        Call moGeometryUpd.RegisterList(nList)
      Catch ex As Exception
        CFileLog.LogException(ex)
        Throw ex
      End Try
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), _nativeException)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + _nativeException, False)
    End Try
  End Sub

  Public Sub UnregisterList(ByVal nList As ObviRia.enuScanList)
    Dim _nativeException As String = String.Empty
    ' Unexpected exception safety net.
    Try
      Try
        Call moGeometryUpd.UnregisterList(nList)
      Catch ex As Exception
        CFileLog.LogException(ex)
        Throw ex
      End Try
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), _nativeException)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + _nativeException, False)
    End Try
  End Sub

  ''' <summary>
  ''' FixSymbolsList is given the id list and count before the count is checked. With no symbols, no
  ''' request is sent and completion is raised at once, so callers waiting for it still finish, but
  ''' only while connected.
  ''' </summary>
  Public Sub RequestGeometryHistory(ByRef anSymbolId() As Integer, ByVal nCount As Integer, ByVal dBeginDate As Date, ByVal dEndDate As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
    Dim _nativeException As String = String.Empty
    ' Unexpected exception safety net.
    Try
      Try

        Call moGeometryUpd.FixSymbolsList(anSymbolId, nCount)
        If nCount > 0 Then
          Call moGeometryHist.RequestGeometryHistory(anSymbolId, nCount, dBeginDate, dEndDate, nPeriodicity, nCompression)
        Else
          Call RaiseGeometryHistoryCompleted(nPeriodicity, nCompression)
        End If

      Catch ex As Exception
        CFileLog.LogException(ex)
        Throw ex
      End Try
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), _nativeException)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + _nativeException, False)
    End Try
  End Sub

  ''' <summary>
  ''' Unlike the other public methods, a managed failure here is logged and not rethrown to the
  ''' caller.
  ''' </summary>
  Public Sub CancelGeometryHistory()
    Dim _nativeException As String = String.Empty
    ' Unexpected exception safety net.
    Try
      Try
        Call moGeometryHist.CancelGeometryHistory()

      Catch ex As Exception
        CFileLog.LogException(ex)
      End Try
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), _nativeException)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + _nativeException, False)
    End Try
  End Sub

#End Region

#Region "Private Procedures"

  ''' <summary>
  ''' Disabling the timer first makes the timeout fire once. If the connection came up in time,
  ''' nothing is done.
  ''' </summary>
  Private Sub moTimer_Elapsed(ByVal sender As Object, ByVal eventArgs As Timers.ElapsedEventArgs) Handles moTimer.Elapsed
    Dim _nativeException As String = String.Empty
    ' Unexpected exception safety net.
    Try
      Try
        moTimer.Enabled = False
        Threading.Monitor.Enter(moLogin)
        If Not mbConnected Then
          ' Tears down the login and both feeds without clearing mbInitialized, then reports
          ' enuTimeout as the logon result.
          Call moLogin.Terminate()
          Call moGeometryUpd.Terminate()
          Call moGeometryHist.Terminate()
          RaiseLogon(enuNSError.enuTimeout)
        End If
        Threading.Monitor.Exit(moLogin)
      Catch ex As Exception
        Threading.Monitor.Exit(moLogin)
        CFileLog.LogException(ex)
      End Try
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), _nativeException)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + _nativeException, True)
    End Try
  End Sub

#End Region

End Class
