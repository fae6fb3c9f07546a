Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError
Imports ObviRia

''' <summary>
''' Provides an abstract base class to be used when creating protocol
''' classes.
''' </summary>
''' <remarks>The protocol class provides an interface between the
''' CCommBase and CCommManager operations and the application to which the
''' connection or connection manager belong. For example, the protocol class
''' operations are called whenever a connection comes online, disconnects,
''' new data is available, etc.</remarks>
''' <threadsafety static="True" instance="True"/>
<System.Runtime.InteropServices.ComVisible(False)>
Public MustInherit Class CProtocolBase

    ''' <summary>
    ''' The base class never assigns these fields. Until a derived class or the CommHandler
    ''' setter fills them, the properties return Nothing.
    ''' </summary>
    Protected moCommManager As CCommManager
    Protected moCommHandler As CCommBase
    Protected msPerfCategory As String
    Protected msName As String

    Public Sub New(ByVal oCommManager As CCommManager, ByVal sPerfCategory As String, ByVal sName As String)
        moCommManager = oCommManager
        msPerfCategory = sPerfCategory
        msName = sName
    End Sub

    ''' <summary>
    ''' The base only stores and returns this handler and never calls into it itself.
    ''' </summary>
    Property CommHandler() As CCommBase
        Get
            Const csFUNC As String = "CommHandler_Get"
            Dim sESS As String = String.Empty

            ' The catch runs only when FilterNativeException returns True. As a filter it is
            ' evaluated before the stack unwinds, the only point where
            ' Marshal.GetExceptionPointers still describes the fault. Otherwise the exception
            ' reaches the caller unchanged.
            Try

                Return moCommHandler

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sESS)
                ' sESS is passed to the filter and logged after the managed stack trace. After
                ' logging, the getter ends with no Return and so yields Nothing instead of
                ' rethrowing.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sESS, False)
            End Try

        End Get
        Set(ByVal Value As CCommBase)
            ' Nothing is accepted here, and the getter then returns Nothing.
            moCommHandler = Value
        End Set
    End Property

    ''' <summary>
    ''' We typically use the Windows Performance Counters for
    ''' tracking average, minimum and maximum times that certain
    ''' operations take. This property is provided for uniquely
    ''' identifying the counter name any of our derived classes
    ''' use for these purposes.  The CommManagerSuperDump can
    ''' then retrieve and report on the performance of these
    ''' operations.
    ''' </summary>
    Public ReadOnly Property PerfCategory() As String
        Get
            Const csFUNC As String = "PerfCategory_Get"
            Dim sESS As String = String.Empty

            ' Same filtered catch as CommHandler. A caught exception makes this getter return
            ' Nothing.
            Try

                Return msPerfCategory

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sESS)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sESS, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' The name of the protocol used for identifying the protocol handling in logs.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Const csFUNC As String = "Name_Get"
            Dim sESS As String = String.Empty

            ' Same filtered catch as CommHandler. A caught exception makes this getter return
            ' Nothing.
            Try

                Return msName

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sESS)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sESS, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Tells the protocol handler to setup all necessary functionality for the process
    ''' to handle network connections.  If this is a Client-only process,
    ''' then no initialization is necessary and this method should return
    ''' immediately.
    ''' </summary>
    Public Overridable Sub InitializeServerProtocol()
        Const csFUNC As String = "CProtocolBase.InitializeServerProtocol"
        Dim sESS As String = String.Empty

        ' The base body is empty, so a client-only process needs no override and an override
        ' may call it without effect.
        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sESS)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sESS, False)
        End Try
    End Sub

    ''' <summary>
    ''' Called when communications are shutting down and the connection manager
    ''' and connection are no longer functional or available.
    ''' </summary>
    Public Overridable Sub TerminateServerProtocol()
        Const csFUNC As String = "CProtocolBase.TerminateServerProtocol"
        Dim sESS As String = String.Empty

        ' Empty in the base. Per the summary, an override must not depend on the connection
        ' manager or connection still working.
        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sESS)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sESS, False)
        End Try
    End Sub

    ''' <summary>
    ''' This method is called when a new connection is accepted by the
    ''' Connection Manager.  This is the first opportunity for the protocol
    ''' to initialize any structures and/or authorize this incoming
    ''' connection.  If for any reason the connection is not desired, this is
    ''' the opportunity to cancel the connection.  If this method returns
    ''' without canceling the connection then the connection is considered
    ''' active in the system and all protocol and connection functions should
    ''' be able to access the connection at this point.
    ''' </summary>
    Public Overridable Sub OnNewServerConnection(ByVal oConnection As CConnection)
        Const csFUNC As String = "CProtocolBase.OnNewServerConnection"
        Dim sESS As String = String.Empty

        ' The base accepts every connection. With no override nothing cancels it, so it is
        ' active as soon as this returns.
        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sESS)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sESS, False)
        End Try
    End Sub

    ''' <summary>
    ''' Called when new data is available to be read from the connection.  Some
    ''' protocols are asynchronous (new messages initiated by the remote computer)
    ''' and some are synchronous (responses only in reply to a request).  Asynch
    ''' protocols will need to detect and handle this event.  Synch protocols will
    ''' have the data read by a synchronous call, normally initiated by the protocol
    ''' creating the request.
    ''' </summary>
    ''' <remarks>Asynchronous protocols will handle this event by reading
    ''' the connection buffer associated with the connection that has data.
    ''' Reading the buffer will remove the data from that buffer and allow
    ''' more data from the network to come in.  Synchronous protocols may
    ''' not handle this event as responses to requests are preferable.</remarks>
    Public Overridable Sub ProcessServerData(ByVal oConnection As CConnection)
        Const csFUNC As String = "CProtocolBase.ProcessServerData"
        Dim sESS As String = String.Empty

        ' The base never reads the connection buffer. Per the remarks, an asynchronous
        ' protocol that does not override this leaves data unread and holds back further
        ' input.
        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sESS)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sESS, False)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a connection disconnection event.  Protocol handlers that create
    ''' or need to clean up data associated with the connection use this event
    ''' to dispose of objects and structures.
    ''' </summary>
    Public Overridable Sub OnServerConnectionDisconnected(ByVal oConnection As CConnection)
        Const csFUNC As String = "CProtocolBase.OnServerConnectionDisconnected"
        Dim sESS As String = String.Empty

        ' Nothing is released here, so any per-connection state a derived class creates must
        ' be freed in its override.
        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sESS)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sESS, False)
        End Try
    End Sub

    ''' <summary>
    ''' Handles an error event raised by the connection.  Such an error
    ''' may interfere with the correct processing of the protocol.
    ''' </summary>
    Public Overridable Sub OnServerConnectionError(ByVal oConnection As CConnection, nError As enuNSError, _
                                                   ByVal sDescription As String)
        Const csFUNC As String = "CProtocolBase.OnServerConnectionError"
        Dim sESS As String = String.Empty

        ' The base ignores nError and sDescription, so the error is neither logged nor acted
        ' on unless overridden.
        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sESS)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sESS, False)
        End Try
    End Sub

    ''' <summary>
    ''' Tells the protocol handler to setup all necessary functionality for the process
    ''' to handle network connections.  If this is a Server-only process,
    ''' then no initialization is necessary and this method should return
    ''' immediately.
    ''' </summary>
    Public Overridable Sub InitializeClientProtocol()
        Const csFUNC As String = "CProtocolBase.InitializeClientProtocol"
        Dim sESS As String = String.Empty

        ' Empty, so a server-only process needs no override and an override may call it
        ' without effect.
        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sESS)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sESS, False)
        End Try
    End Sub

    ''' <summary>
    ''' Called when communications are shutting down and the connection manager
    ''' and connection are no longer functional or available.
    ''' </summary>
    Public Overridable Sub TerminateClientProtocol()
        Const csFUNC As String = "CProtocolBase.TerminateClientProtocol"
        Dim sESS As String = String.Empty

        ' Empty in the base. Per the summary, client shutdown work that needs no live
        ' connection belongs in the override.
        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sESS)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sESS, False)
        End Try
    End Sub

    ''' <summary>
    ''' This method is called when the initiated connection is connected to
    ''' the remote computer.  This is the first opportunity for the protocol
    ''' to initialize any structures and/or authorize this incoming
    ''' connection.  If for any reason the connection is not desired, this is
    ''' the opportunity to cancel the connection.  If this method returns
    ''' without canceling the connection then the connection is considered
    ''' active in the system and all protocol and connection functions should
    ''' be able to access the connection at this point.
    ''' </summary>
    Public Overridable Sub OnClientConnectionConnected(ByVal oConnection As CConnection)
        Const csFUNC As String = "CProtocolBase.OnClientConnectionConnected"
        Dim sESS As String = String.Empty

        ' With no override, every outgoing connection is kept and treated as active once this
        ' returns.
        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sESS)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sESS, False)
        End Try
    End Sub

    ''' <summary>
    ''' Called when new data is available to be read from the connection.  Some
    ''' protocols are asynchronous (new messages initiated by the remote computer)
    ''' and some are synchronous (responses only in reply to a request).  Asynch
    ''' protocols will need to detect and handle this event.  Synch protocols will
    ''' have the data read by a synchronous call, normally initiated by the protocol
    ''' creating the request.
    ''' </summary>
    ''' <remarks>Asynchronous protocols will handle this event by reading
    ''' the connection buffer associated with the connection that has data.
    ''' Reading the buffer will remove the data from that buffer and allow
    ''' more data from the network to come in.  Synchronous protocols may
    ''' not handle this event as responses to requests are preferable.</remarks>
    Public Overridable Sub ProcessClientData(ByVal oConnection As CConnection)
        Const csFUNC As String = "CProtocolBase.ProcessClientData"
        Dim sESS As String = String.Empty

        ' The base never reads the connection buffer. Per the remarks, an asynchronous
        ' protocol that does not override this leaves data unread and holds back further
        ' input.
        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sESS)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sESS, False)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a connection disconnection event.  Protocol handlers that create
    ''' or need to clean up data associated with the connection use this event
    ''' to dispose of objects and structures.
    ''' </summary>
    Public Overridable Sub OnClientConnectionDisconnected(ByVal oConnection As CConnection)
        Const csFUNC As String = "CProtocolBase.OnClientConnectionDisconnected"
        Dim sESS As String = String.Empty

        ' Nothing is released here, so per-connection state a derived class creates must be
        ' freed in its override.
        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sESS)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sESS, False)
        End Try
    End Sub

    ''' <summary>
    ''' Handles an error event raised by the connection.  Such an error
    ''' may interfere with the correct processing of the protocol.
    ''' </summary>
    Public Overridable Sub OnClientConnectionError(ByVal oConnection As CConnection, nError As enuNSError, _
                                                   ByVal sDescription As String)
        Const csFUNC As String = "CProtocolBase.OnClientConnectionError"
        Dim sESS As String = String.Empty

        ' The base ignores nError and sDescription, so the error has no effect unless
        ' overridden.
        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sESS)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sESS, False)
        End Try
    End Sub

    Public Overridable Sub DoEvents(ByVal oThread As ObviRia.CThread)
        Const csFUNC As String = "CProtocolBase.DoEvents"
        Dim sESS As String = String.Empty

        ' The base does nothing with oThread, so this hook only has an effect when overridden.
        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sESS)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sESS, False)
        End Try
    End Sub

End Class
