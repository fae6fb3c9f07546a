' Carries one log entry's account, message text, two routing flags and user name as an immutable
' record. The constructor captures every value once, and the read-only properties hand them back
' unchanged.
Imports ZenveLor
Imports SyvaNo
Imports VelnoMex


Friend Class CFixLogMessage
    Private msAccount As String
    Private msMessage As String
    Private mbLogInMainFile As Boolean
    Private mbLogonMsg As Boolean
    ''' <summary>
    ''' The only constructor assigns this field, so the empty default is always replaced by the
    ''' caller's argument.
    ''' </summary>
    Private msGXTraderUserName As String = ""
    Public Sub New(ByVal sAccount As String, _
                   ByVal sMessage As String, _
                   ByVal bLogInMainFile As Boolean, _
                   ByVal bLogonMsg As Boolean, _
                   ByVal sGXTraderUserName As String)
        ' Arguments are stored as given with no checks, so a Nothing account or message is still
        ' Nothing when read back.
        msAccount = sAccount
        msMessage = sMessage
        mbLogInMainFile = bLogInMainFile
        mbLogonMsg = bLogonMsg
        msGXTraderUserName = sGXTraderUserName
    End Sub
    Public ReadOnly Property Account() As String
        Get
            Account = msAccount
        End Get
    End Property
    Public ReadOnly Property Message() As String
        Get
            Message = msMessage
        End Get
    End Property
    Public ReadOnly Property LogInMainFile() As Boolean
        Get
            LogInMainFile = mbLogInMainFile
        End Get
    End Property
    Public ReadOnly Property LogonMsg() As Boolean
        Get
            LogonMsg = mbLogonMsg
        End Get
    End Property
    Public ReadOnly Property GXTraderUserName() As String
        Get
            GXTraderUserName = msGXTraderUserName
        End Get
    End Property
End Class
