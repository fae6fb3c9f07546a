' Defines the library's own exception type, which carries an event class, category and error code
' alongside the usual message, source and inner exception. Its static helpers classify codes into
' protocol, internet and runtime groups, turn codes into localized text, and walk InnerException
' chains to find socket errors or a CNSException with a given code. The (message, inner)
' constructor copies these codes from a CNSException inner, so wrapping with GetException keeps
' the classification of the original error. ToString produces one semicolon-separated record.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ZenveLor
Imports ZenveLor.Utility
Imports ZenveLor.modLocalize

''' <summary>
''' Hidden from COM, so COM callers see only the message and error number of this exception, not its
''' extra properties.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class CNSException
    Inherits ApplicationException

    ''' <summary>
    ''' Class, category and code are set once in the constructors and exposed read-only.
    ''' </summary>
    Private mnClass As enuEventClass
    Private mnCategory As enuEventCategory
    Private mnErrorCode As enuNSError

    Public Sub New(ByVal nClass As enuEventClass, ByVal nCategory As enuEventCategory, ByVal sSource As String, ByVal nErrorCode As enuNSError, ByVal sMessage As String)
        MyBase.New(sMessage)
        Me.Source = sSource
        mnClass = nClass
        mnCategory = nCategory
        mnErrorCode = nErrorCode
    End Sub

    Public Sub New(ByVal nClass As enuEventClass, ByVal nCategory As enuEventCategory, ByVal sSource As String, ByVal nErrorCode As enuNSError, ByVal sMessage As String, ByVal oInnerException As Exception)
        MyBase.New(sMessage, oInnerException)
        Me.Source = sSource
        mnClass = nClass
        mnCategory = nCategory
        mnErrorCode = nErrorCode
    End Sub

    ''' <summary>
    ''' Constructors without class or category default them to enuNormal and enuOther.
    ''' </summary>
    Public Sub New(ByVal sSource As String, ByVal nErrorCode As enuNSError, ByVal sMessage As String)
        MyBase.New(sMessage)
        Me.Source = sSource
        mnClass = enuEventClass.enuNormal
        mnCategory = enuEventCategory.enuOther
        mnErrorCode = nErrorCode
    End Sub

    Public Sub New(ByVal nErrorCode As enuNSError, ByVal sMessage As String)
        MyBase.New(sMessage)
        mnClass = enuEventClass.enuNormal
        mnCategory = enuEventCategory.enuOther
        mnErrorCode = nErrorCode
    End Sub

    ''' <summary>
    ''' Inherits class, category and code from a CNSException inner so a wrapped error keeps its
    ''' classification; any other inner exception yields enuNormal, enuOther and enuUnknown.
    ''' </summary>
    Public Sub New(ByVal sMessage As String, ByVal oInnerException As Exception)
        MyBase.New(sMessage, oInnerException)
        If TypeOf oInnerException Is CNSException Then
            mnClass = DirectCast(oInnerException, CNSException).ExceptionClass
            mnCategory = DirectCast(oInnerException, CNSException).Category
            mnErrorCode = DirectCast(oInnerException, CNSException).ErrorCode
        Else
            mnClass = enuEventClass.enuNormal
            mnCategory = enuEventCategory.enuOther
            mnErrorCode = enuNSError.enuUnknown
        End If
    End Sub

    ''' <summary>
    ''' The message is derived from the code, for example enuTimeout gives the localized "Timeout".
    ''' </summary>
    Public Sub New(ByVal nErrorCode As enuNSError)
        MyBase.New(ErrorCodeToString(nErrorCode))
        mnClass = enuEventClass.enuNormal
        mnCategory = enuEventCategory.enuOther
        mnErrorCode = nErrorCode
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
    ''' <summary>
    ''' Checks e and then each InnerException in turn, returning True at the first CNSException
    ''' whose code matches; a Nothing e returns False.
    ''' </summary>
    Shared Function IsNSException(ByVal e As Exception, ByVal nErrorCode As enuNSError) As Boolean
        While Not e Is Nothing
            If TypeOf e Is CNSException AndAlso DirectCast(e, CNSException).ErrorCode = nErrorCode Then Return True
            e = e.InnerException
        End While
        Return False
    End Function

    ''' <summary>
    ''' Codes without a case, such as enuConfigError, enuBadData or enuInvalidArgument, reach Case
    ''' Else and have the enum's ToString text placed in the "{0}" slot.
    ''' </summary>
    Public Shared Function ErrorCodeToString(ByVal nError As enuNSError) As String
        Select Case nError
            Case enuNSError.enuNoError : Return TL("No error")
            Case enuNSError.enuNotInitialized : Return TL("Not initialized")
            Case enuNSError.enuUserAbort : Return TL("User abort")

            Case enuNSError.enuServerNotAvailable : Return TL("Server not available")
            Case enuNSError.enuDistrServerNotAvailable : Return TL("Distribution server not available")
            Case enuNSError.enuMarketScansServerNotAvailable : Return TL("MarketScans server not available")
            Case enuNSError.enuOmniVestServerNotAvailable : Return TL("OmniVest server not available")
            Case enuNSError.enuHistServerNotAvailable : Return TL("Historical server not available")
            Case enuNSError.enuServerBusy : Return TL("Server busy")
            Case enuNSError.enuInvalidUserPassword : Return TL("Invalid user name or password")
            Case enuNSError.enuInvalidCookie : Return TL("Invalid cookie")
            Case enuNSError.enuAccountViolation : Return TL("Another user connected using the same account")
            Case enuNSError.enuAccessDenied : Return TL("Access Denied")
            Case enuNSError.enuNotEntitled : Return TL("Not entitled")
            Case enuNSError.enuInvalidSymbol : Return TL("Invalid symbol")
            Case enuNSError.enuTooManySymbols : Return TL("Too many symbols")

            Case enuNSError.enuTimeout : Return TL("Timeout")
            Case enuNSError.enuWinSock : Return TL("Winsock error")
            Case enuNSError.enuOutOfMemory : Return TL("Out of memory")
            Case enuNSError.enuSystemException : Return TL("System error")
            Case enuNSError.enuParsingError : Return TL("Parsing error")
            Case enuNSError.enuInvalidPC : Return TL("Invaliad periodicity/compression")
            Case enuNSError.enuNoDataAvailable : Return TL("No data available")
            Case enuNSError.enuNotConnected : Return TL("Not connected")
            Case enuNSError.enuServerDisconnect : Return TL("Disconnected from server")
            Case enuNSError.enuUnknown : Return TL("Unknown error")
            Case Else : Return TL("Unknown error ({0})", nError.ToString)
        End Select
    End Function

    ''' <summary>
    ''' Every comma in the finished string is replaced, including commas inside the message and
    ''' stack trace from MyBase.ToString, so "a, b" becomes "a; b". The vbCrLf field puts the base
    ''' text on a new line after "Source;Class;Category;Code;".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return (String.Format(
                                  "{0},{1},{2},{3},{4},{5}",
                                  Me.Source, mnClass, mnCategory, mnErrorCode, vbCrLf, MyBase.ToString
                                )).Replace(",", ";")
    End Function

    ''' <summary>
    ''' Uses Or rather than OrElse, so every comparison is evaluated; the result is the same as a
    ''' short-circuit test.
    ''' </summary>
    Shared Function IsProtocolError(ByVal nError As enuNSError) As Boolean
        Return nError = enuNSError.enuDistrServerNotAvailable Or
               nError = enuNSError.enuHistServerNotAvailable Or
               nError = enuNSError.enuServerBusy Or
               nError = enuNSError.enuInvalidUserPassword Or
               nError = enuNSError.enuInvalidCookie Or
               nError = enuNSError.enuAccountViolation Or
               nError = enuNSError.enuAccessDenied Or
               nError = enuNSError.enuNotEntitled Or
               nError = enuNSError.enuNoDataAvailable Or
               nError = enuNSError.enuInvalidSymbol Or
               nError = enuNSError.enuTooManySymbols Or
               nError = enuNSError.enuServerDisconnect
    End Function

    Shared Function IsInternetError(ByVal nError As enuNSError) As Boolean
        Return nError = enuNSError.enuServerNotAvailable Or
               nError = enuNSError.enuTimeout Or
               nError = enuNSError.enuWinSock Or
               nError = enuNSError.enuNotConnected Or
               nError = enuNSError.enuInternetError
    End Function

    Shared Function IsRuntimeError(ByVal nError As enuNSError) As Boolean
        Return nError = enuNSError.enuNotInitialized Or
               nError = enuNSError.enuSystemException Or
               nError = enuNSError.enuInvalidPC Or
               nError = enuNSError.enuConfigError Or
               nError = enuNSError.enuBadData Or
               nError = enuNSError.enuInvalidArgument Or
               nError = enuNSError.enuUnknown
    End Function

    ''' <summary>
    ''' The Do loop tests e itself before moving to its inner exceptions, so a SocketException at
    ''' any depth is found.
    ''' </summary>
    Shared Function IsSocketException(ByVal e As Exception) As Boolean
        Dim oException As Exception = e
        Do
            If TypeOf oException Is Net.Sockets.SocketException Then Return True
            oException = oException.InnerException
        Loop While Not oException Is Nothing
        Return False
    End Function

    ''' <summary>
    ''' Stops at the first CNSException in the chain and writes its code to nError even when it then
    ''' returns False for a runtime error. If the chain holds no CNSException, nError is left
    ''' unchanged. For example, an outer Exception wrapping enuTimeout returns True with nError =
    ''' enuTimeout.
    ''' </summary>
    Shared Function IsNSError(ByVal e As Exception, ByRef nError As enuNSError) As Boolean
        Dim oException As Exception = e
        Do
            If TypeOf oException Is CNSException Then
                nError = DirectCast(oException, CNSException).ErrorCode
                Return Not IsRuntimeError(nError)
            End If
            oException = oException.InnerException
        Loop While Not oException Is Nothing
        Return False
    End Function

    ''' <summary>
    ''' A non-empty sMessage is prefixed, so "Load failed" with inner "Timeout" gives "Load failed -
    ''' Timeout". A CNSException is rewrapped through the (message, inner) constructor so its codes
    ''' carry over.
    ''' </summary>
    Shared Function GetException(ByVal sMessage As String, ByVal e As Exception) As Exception
        Dim sMsg As String
        If sMessage.Length > 0 Then
            sMsg = sMessage & " - " & e.Message
        Else
            sMsg = e.Message
        End If
        If TypeOf e Is CNSException Then
            Return New CNSException(sMsg, e)
        Else
            Return New Exception(sMsg, e)
        End If
    End Function

    ''' <summary>
    ''' Recurses until InnerException is Nothing and returns the deepest exception, or e itself when
    ''' it has no inner exception.
    ''' </summary>
    Shared Function GetInnerException(ByVal e As Exception) As Exception
        If e.InnerException Is Nothing Then Return e
        Return GetInnerException(e.InnerException)
    End Function
End Class
