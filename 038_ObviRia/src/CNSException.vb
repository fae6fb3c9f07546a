' Defines an ApplicationException that carries an event class, an event category and an enuNSError
' code along with the message. Constructors that take no class or category fill in enuNormal and
' enuOther. The message-plus-inner constructor copies all three values from a wrapped
' CNSException, so a code survives re-wrapping through GetException. The shared helpers walk the
' InnerException chain to find a code, a matching code or a socket exception, and sort codes into
' protocol, internet and runtime groups. ErrorCodeToString turns a code into text through TL, and
' ToString flattens the fields into one semicolon-separated record.
Option Strict On
Option Explicit On 
Imports ZenveLor

''' <summary>
''' Exceptions specilized in Market Watch
''' </summary>
''' <remarks></remarks>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CNSException
    Inherits ApplicationException
    ''' <summary>
    ''' Set by every constructor and afterwards only readable, through ExceptionClass; the Category
    ''' and ErrorCode fields below follow the same rule.
    ''' </summary>
    Private mnClass As enuEventClass
    Private mnCategory As enuEventCategory
    Private mnErrorCode As enuNSError
    
    Public Sub New(ByVal nClass As enuEventClass, ByVal nCategory As enuEventCategory, _
                    ByVal sSource As String, ByVal nErrorCode As enuNSError, ByVal sMessage As String)
        MyBase.New(sMessage)
        ' Assigning Source replaces the base exception's default source with the caller's label;
        ' the constructors without an sSource parameter leave it unset.
        Me.Source = sSource
        Me.mnClass = nClass
        Me.mnCategory = nCategory
        Me.mnErrorCode = nErrorCode
    End Sub
    Public Sub New(ByVal nClass As enuEventClass, ByVal nCategory As enuEventCategory, _
                  ByVal sSource As String, ByVal nErrorCode As enuNSError, ByVal sMessage As String, ByVal oInnerException As Exception)
        MyBase.new(sMessage, oInnerException)
        Me.Source = sSource
        Me.mnClass = nClass
        Me.mnCategory = nCategory
        Me.mnErrorCode = nErrorCode
    End Sub
    Public Sub New(ByVal sSource As String, ByVal nErrorCode As enuNSError, ByVal sMessage As String)
        MyBase.New(sMessage)
        Me.Source = sSource
        ' Callers that give no class or category get enuNormal and enuOther, the same defaults the
        ' later constructors use.
        Me.mnClass = enuEventClass.enuNormal
        Me.mnCategory = enuEventCategory.enuOther
        Me.mnErrorCode = nErrorCode
    End Sub
    Public Sub New(ByVal nErrorCode As enuNSError, ByVal sMessage As String)
        MyBase.new(sMessage)
        Me.mnClass = enuEventClass.enuNormal
        Me.mnCategory = enuEventCategory.enuOther
        Me.mnErrorCode = nErrorCode
    End Sub
    Public Sub New(ByVal sMessage As String, ByVal oInnerException As Exception)
        MyBase.new(sMessage, oInnerException)
        ' TypeOf on a Nothing inner exception is False, so a missing inner gets the defaults with
        ' enuUnknown; only a wrapped CNSException passes its class, category and code up.
        If TypeOf oInnerException Is CNSException Then
            Me.mnClass = DirectCast(oInnerException, CNSException).ExceptionClass
            Me.mnCategory = DirectCast(oInnerException, CNSException).Category
            Me.mnErrorCode = DirectCast(oInnerException, CNSException).ErrorCode
        Else
            Me.mnClass = enuEventClass.enuNormal
            Me.mnCategory = enuEventCategory.enuOther
            Me.mnErrorCode = enuNSError.enuUnknown
        End If
    End Sub
    Public Sub New(ByVal nErrorCode As enuNSError)
        ' The message is built from the code, so New CNSException(enuTimeout) carries the TL text
        ' for "Timeout".
        MyBase.new(ErrorCodeToString(nErrorCode))
        Me.mnClass = enuEventClass.enuNormal
        Me.mnCategory = enuEventCategory.enuOther
        Me.mnErrorCode = nErrorCode
    End Sub
    Public ReadOnly Property ExceptionClass() As enuEventClass
        Get
            ExceptionClass = mnClass
        End Get
    End Property

    Public ReadOnly Property Category() As enuEventCategory
        Get
            Category = mnCategory
        End Get
    End Property
    Public ReadOnly Property ErrorCode() As enuNSError
        Get
            ErrorCode = mnErrorCode
        End Get
    End Property
    Public Shared Function IsNSException(ByVal e As Exception, _
                                            ByVal nErrorCode As enuNSError) As Boolean
        ' Searches from the outermost exception inward and stops at the first CNSException whose
        ' code matches; a CNSException with another code does not end the search. A plain
        ' Exception wrapping CNSException(enuTimeout) gives True for enuTimeout, and Nothing gives
        ' False.
        Do While Not e Is Nothing
            If TypeOf e Is CNSException AndAlso _
                DirectCast(e, CNSException).ErrorCode = nErrorCode Then
                Return True
            Else
                e = e.InnerException
            End If
        Loop
        Return False
    End Function


    Public Shared Function ErrorCodeToString(ByVal nError As enuNSError) As String
        Select Case nError
            Case enuNSError.enuNoError
                ErrorCodeToString = TL("No error")
            Case enuNSError.enuNotInitialized
                ErrorCodeToString = TL("Not initialized")
            Case enuNSError.enuUserAbort
                ErrorCodeToString = TL("User abort")
            Case enuNSError.enuServerNotAvailable
                ErrorCodeToString = TL("Server not available")
            Case enuNSError.enuDistrServerNotAvailable
                ErrorCodeToString = TL("Distribution server not available")
            Case enuNSError.enuMarketScansServerNotAvailable
                ErrorCodeToString = TL("MarketScans server not available")
            Case enuNSError.enuOmniVestServerNotAvailable
                ErrorCodeToString = TL("OmniVest server not available")
            Case enuNSError.enuHistServerNotAvailable
                ErrorCodeToString = TL("Historical server not available")
            Case enuNSError.enuServerBusy
                ErrorCodeToString = TL("Server busy")
            Case enuNSError.enuInvalidUserPassword
                ErrorCodeToString = TL("Invalid user name or password")
            Case enuNSError.enuInvalidCookie
                ErrorCodeToString = TL("Invalid cookie")
            Case enuNSError.enuAccountViolation
                ErrorCodeToString = TL("Another user connected using the same account")
            Case enuNSError.enuAccessDenied
                ErrorCodeToString = TL("Access Denied")
            Case enuNSError.enuNotEntitled
                ErrorCodeToString = TL("Not entitled")
            Case enuNSError.enuInvalidSymbol
                ErrorCodeToString = TL("Invalid symbol")
            Case enuNSError.enuTooManySymbols
                ErrorCodeToString = TL("Too many symbols")
            Case enuNSError.enuTimeout
                ErrorCodeToString = TL("Timeout")
            Case enuNSError.enuWinSock
                ErrorCodeToString = TL("Winsock error")
            Case enuNSError.enuOutOfMemory
                ErrorCodeToString = TL("Out of memory")
            Case enuNSError.enuSystemException
                ErrorCodeToString = TL("System error")
            Case enuNSError.enuParsingError
                ErrorCodeToString = TL("Parsing error")
            Case enuNSError.enuInvalidPC
                ErrorCodeToString = TL("Invaliad periodicity/compression")
            Case enuNSError.enuNoDataAvailable
                ErrorCodeToString = TL("No data available")
            Case enuNSError.enuNotConnected
                ErrorCodeToString = TL("Not connected")
            Case enuNSError.enuServerDisconnect
                ErrorCodeToString = TL("Disconnected from server")
            Case enuNSError.enuUnknown
                ErrorCodeToString = TL("Unknown error")
            ' Codes that have no case here, such as enuInternetError, enuConfigError, enuBadData
            ' and enuInvalidArgument, end up here and pass the enum's name to TL as an extra
            ' argument.
            Case Else
                ErrorCodeToString = TL("Unknown error ({0})", nError.ToString)
        End Select
    End Function
    Public Overloads Overrides Function ToString() As String
        Dim sRet As String
        ' Every comma in the result becomes a semicolon, including commas inside the message and
        ' stack trace, so a timeout from source "Feed" starts
        ' "Feed;enuNormal;enuOther;enuTimeout;", then a line break and ";", then the base text.
        sRet = String.Format("{0},{1},{2},{3},{4},{5}", _
            Me.Source, Me.mnClass, Me.mnCategory, Me.mnErrorCode, vbCrLf, MyBase.ToString)
        Return sRet.Replace(",", ";")
    End Function

   
    Public Shared Function IsProtocolError(ByVal nError As enuNSError) As Boolean
        ' The three classifiers do not overlap: enuServerNotAvailable counts as an internet error
        ' rather than a protocol one, and enuUnknown only as a runtime error. Codes such as
        ' enuNoError, enuUserAbort, enuOutOfMemory and enuParsingError belong to none of them.
        Return nError = enuNSError.enuDistrServerNotAvailable Or _
                nError = enuNSError.enuHistServerNotAvailable Or _
                nError = enuNSError.enuServerBusy Or _
                nError = enuNSError.enuInvalidUserPassword Or _
                nError = enuNSError.enuInvalidCookie Or _
                nError = enuNSError.enuAccountViolation Or _
                nError = enuNSError.enuAccessDenied Or _
                nError = enuNSError.enuNotEntitled Or _
                nError = enuNSError.enuNoDataAvailable Or _
                nError = enuNSError.enuInvalidSymbol Or _
                nError = enuNSError.enuTooManySymbols Or _
                nError = enuNSError.enuServerDisconnect
    End Function
    
    Public Shared Function IsInternetError(ByVal nError As enuNSError) As Boolean
        Return nError = enuNSError.enuServerNotAvailable Or _
                nError = enuNSError.enuTimeout Or _
                nError = enuNSError.enuWinSock Or _
                nError = enuNSError.enuNotConnected Or _
                nError = enuNSError.enuInternetError
    End Function
    
    'this method checks for errors that relate
    ' to system state, and may not be recoverable
    Public Shared Function IsRuntimeError(ByVal nError As enuNSError) As Boolean
        ' IsNSError depends on this group: a code listed here makes it return False even when it
        ' found a CNSException.
        Return nError = enuNSError.enuNotInitialized Or _
                nError = enuNSError.enuSystemException Or _
                nError = enuNSError.enuInvalidPC Or _
                nError = enuNSError.enuConfigError Or _
                nError = enuNSError.enuBadData Or _
                nError = enuNSError.enuInvalidArgument Or _
                nError = enuNSError.enuUnknown
    End Function
    
    Public Shared Function IsSocketException(ByVal e As Exception) As _
            Boolean
        ' Returns True if the exception or any exception nested inside it, at any depth, is a
        ' System.Net.Sockets.SocketException.
        Dim oEx As Exception = e
        Do
            If TypeOf (oEx) Is System.Net.Sockets.SocketException Then
                Return True
            End If
            oEx = oEx.InnerException
        Loop While Not oEx Is Nothing
        Return False
    End Function
    
    Public Shared Function IsNSError(ByVal e As Exception, _
            ByRef nError As enuNSError) As Boolean
        Dim oEx As Exception = e
        Do
            ' Only the outermost CNSException is examined, so a runtime code on it hides any code
            ' deeper in the chain. CNSException(enuAccessDenied) gives True and
            ' CNSException(enuBadData) gives False. nError keeps its incoming value when the chain
            ' holds no CNSException.
            If TypeOf (oEx) Is CNSException Then
                nError = DirectCast(oEx, CNSException).ErrorCode
                Return Not CNSException.IsRuntimeError(nError)
            End If
            oEx = oEx.InnerException
        Loop While Not oEx Is Nothing
        Return False
    End Function
    
    Public Shared Function GetException(ByVal sMessage As String, ByVal e As Exception) As _
        Exception
        Dim sMsg As String
        ' A non-empty prefix is joined with " - ", so "Loading quotes" and an inner message
        ' "Timeout" give "Loading quotes - Timeout".
        If sMessage.Length > 0 Then
            sMsg = sMessage + " - " + e.Message
        Else
            sMsg = e.Message
        End If
        ' A CNSException is wrapped through the message-plus-inner constructor, which copies
        ' class, category and code, so IsNSError on the result still sees the original code; any
        ' other exception becomes a plain Exception.
        If TypeOf (e) Is CNSException Then
            GetException = _
                New CNSException(sMsg, e)
        Else
            GetException = _
                New Exception(sMsg, e)
        End If
    End Function

    'this method gets the inner most exception if present
    Public Shared Function GetInnerException(ByVal e As Exception) As _
        Exception
        ' Recurses one level per InnerException and returns the deepest exception; an exception
        ' with no inner is returned as is.
        If e.InnerException Is Nothing Then
            GetInnerException = e
        Else
            GetInnerException = CNSException.GetInnerException(e.InnerException)
        End If
    End Function

End Class
