' Base type for tag=value messages whose fields are separated by Chr(1), as in FIX. GetMsgObj
' picks a subclass from the message type string, and SetRawMessage stores the text. The properties
' then read fields on demand through GetField, which splits the text once into masFields and
' reuses that array until SetRawMessage or SetSendToSend changes msMessage and clears it. Routing
' is kept in two places: SendToType and SendTo live in private fields set by SetSendTo, while
' SetSendToSend writes a final destination into the text itself as fields 9751 and 9752. Every
' public method and getter that has a body runs inside a Try whose Catch fires only when
' FilterNativeException accepts the exception; it logs through LogError, and functions and getters
' then yield their type's default value.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

Public MustInherit Class CMessage
''' <summary>
''' Full message text in tag=value form, and the source for every GetField lookup. Changing it
''' without clearing masFields would leave lookups reading stale fields.
''' </summary>
Private msMessage As String
''' <summary>
''' Chooses what MessageCustom returns: when True, the text is trimmed by GetCustomMsg; otherwise
''' msMessage is returned whole.
''' </summary>
Private mbRawMessage As Boolean
''' <summary>
''' Kept apart from field 34, which RcvdSeqNumber reads from the text, so the outgoing number can
''' differ from the one the message carries.
''' </summary>
Private mnSendSeqNumber As Integer

Private mnSendToType As enuSendTo
Private msSendTo As String

''' <summary>
''' SetSendToSend stores these values in field 9751 as their integer form, and SendToTypeSend
''' converts them back, so the numbers must stay stable for stored text to keep decoding.
''' </summary>
Public Enum enuSendTo
    enuNotSet = 0
    enuReceivedDontSend = 1
    enuServer = 2
    enuConnection = 3
    enuAccount = 4 'account is optional, not valid on all flows
End Enum

Private mdTCPTime As Date
Private msUserID As String

Private msAccount As String
Private mbGXisIB As Boolean
''' <summary>
''' Cache of msMessage split on Chr(1). It is Nothing until GetField first runs and after any change
''' to msMessage, and GetField rebuilds it on the next lookup.
''' </summary>
Private masFields() As String

''' <summary>
''' Subclasses supply these. Name is padded to 20 characters in ToStringBase, and ToString is the
''' default source for ToStringFixViewer.
''' </summary>
Public MustOverride ReadOnly Property Name() As String
Public MustOverride Overrides Function ToString() As String
Public MustOverride ReadOnly Property MsgType() As String
Public MustOverride ReadOnly Property StoreForResend() As Boolean
Public MustOverride ReadOnly Property ReProcessPossibleDupes() As Boolean
Public MustOverride ReadOnly Property LogInMainAccountFile() As Boolean
Public MustOverride ReadOnly Property LogForOATS() As Boolean
''' <summary>
''' FormatMessage turns each value into a text label: UNKN, SEND, SENDFAILED, RCVD or EXCP. Any
''' other integer cast to this type becomes "????".
''' </summary>
Public Enum enuTCPDirection
    enuNotSet = 0
    enuSEND = 1
    enuSENDFAILED = 2
    enuRCVD = 3
    enuException = 4
End Enum

Public Overridable Function ToStringFixViewer(bVerbose As Boolean) As String
    Dim sNativeExceptionInfo As String = String.Empty
    Try
        ' bVerbose does not change the base result; subclasses that override can use it.
        ToStringFixViewer = ToString()
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
End Function

Public Overridable Function UniquePossibleDupeKey() As String
    Dim sNativeExceptionInfo As String = String.Empty
    Try
        ' Builds a key from the received sequence number, e.g. field 34=12 gives "RCVD_Seq: 12",
        ' so two copies of one message share a key.
        UniquePossibleDupeKey = "RCVD_Seq: " & CStr(RcvdSeqNumber())
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
End Function

Public Sub SetRawMessage(sMessage As String)
    Dim sNativeExceptionInfo As String = String.Empty
    Try
        ' Setting new text also sets the raw flag and clears the cached field array, so the next
        ' GetField splits this text instead of the previous one.
        msMessage = sMessage
        mbRawMessage = True
        masFields = Nothing
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
End Sub

Public Property SendSeqNumber() As Integer
    Get
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            SendSeqNumber = mnSendSeqNumber
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Get
    Set(ByVal value As Integer)
        mnSendSeqNumber = value
    End Set
End Property

Public ReadOnly Property RcvdSeqNumber() As Integer
    Get
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            ' A missing field 34 gives "0" and so 0. A non-numeric value makes CInt throw, which
            ' goes to the filtered Catch below.
            RcvdSeqNumber = CInt(GetField("34", "0"))
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Get
End Property

Public ReadOnly Property OrigSendingTime() As String
    Get
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            OrigSendingTime = GetField("52")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Get
End Property

Public ReadOnly Property MessageCustom() As String
    Get
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            ' Raw text is cut down by GetCustomMsg; text that is not raw is returned as stored.
            If mbRawMessage Then
                MessageCustom = GetCustomMsg()
            Else
                MessageCustom = msMessage
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Get
End Property

Public ReadOnly Property Message() As String
    Get
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            Message = msMessage
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Get
End Property

Public ReadOnly Property MessageIsRaw() As Boolean
    Get
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            MessageIsRaw = mbRawMessage
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Get
End Property

Public ReadOnly Property SendToType() As enuSendTo 'Broker Type, Connection, Account
    Get
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            SendToType = mnSendToType
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Get
End Property

Public ReadOnly Property SendTo() As String 'Connection or Account key
    Get
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            SendTo = msSendTo
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Get
End Property

''' <summary>
''' Sets only the in-memory routing pair. The message text is left alone, so this does not travel
''' with the text the way SetSendToSend's fields do.
''' </summary>
Public Sub SetSendTo(nSendToType As enuSendTo, sSendTo As String)
    Dim sNativeExceptionInfo As String = String.Empty
    Try
        mnSendToType = nSendToType
        msSendTo = sSendTo
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
End Sub

'can usually pre-set this, because it solves the problem of how we look at a message after the receiveddontsend flows above here
'In certain cases the destination is not the same as us
Public Sub SetSendToSend(nFinalDestinationType As enuSendTo, sFinalDestination As String)
    Dim sNativeExceptionInfo As String = String.Empty
    Try
        ' Passing Nothing as the default lets a missing 9752 be told apart from an empty one
        ' ("9752=" returns ""). Only the first call adds the pair, so repeated calls never stack
        ' duplicate routing fields.
        If (GetField("9752", Nothing) Is Nothing) Then
            ' Prepends two fields, e.g. enuAccount with "ABC" gives "9751=4" Chr(1) "9752=ABC"
            ' Chr(1) and then the old text. The cache is then cleared so lookups see the new
            ' fields.
            msMessage = "9751=" & CStr(nFinalDestinationType) & Chr(1) & "9752=" & sFinalDestination & Chr(1) & msMessage
            masFields = Nothing
        End If
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
End Sub

'here is the best flow, SetSendToSend should occur at WRITE time (ie. orders/app) or pre-wire anywhere we easily know the original destination
Public Function SendToTypeSend() As enuSendTo
    Dim sNativeExceptionInfo As String = String.Empty
    Try
        ' Reads back the integer SetSendToSend wrote. When 9751 is absent the default "0" maps to
        ' enuNotSet.
        SendToTypeSend = CType(CInt(GetField("9751", "0")), enuSendTo)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
End Function

Public Function SendToSend() As String
    Dim sNativeExceptionInfo As String = String.Empty
    Try
        ' Returns Nothing, not an empty string, when SetSendToSend has not added field 9752.
        SendToSend = GetField("9752", Nothing)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
End Function

Public Property UserID() As String
    Get
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            UserID = msUserID
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Get
    Set(ByVal value As String)
        msUserID = value
    End Set
End Property

Public ReadOnly Property GXTraderUserID() As String
    Get
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            GXTraderUserID = GetField("9753", Nothing)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Get
End Property

Public Overridable Function Account() As String
    Dim sNativeExceptionInfo As String = String.Empty
    Try
        ' Field 1 is upper-cased, so account keys compare case-insensitively downstream. A missing
        ' field gives "".
        Account = GetField("1", "").ToUpper()
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
End Function

Public Property TCPTime() As Date
    Get
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            TCPTime = mdTCPTime
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Get
    Set(ByVal value As Date)
        mdTCPTime = value
    End Set
End Property

Public Shared Function GetMsgObj(sMessageType As String, sData As String, bRawMessage As Boolean, ByVal bGXisIB As Boolean) As CMessage
    Dim sNativeExceptionInfo As String = String.Empty
    Try
        ' Each known type string makes its subclass with enuServer and an empty destination. Only
        ' "D" also receives bGXisIB. The match is on exact strings, e.g. "Xa" but not "XA".
        Select Case sMessageType
            Case "0"
                GetMsgObj = New CMessage0_Heartbeat(enuSendTo.enuServer, "", sData, bRawMessage) 'direction/destination/connection assigned on inbound after msgobj creation as appropriate
            Case "1"
                GetMsgObj = New CMessage1_TestRequest(enuSendTo.enuServer, "", sData, bRawMessage) 'direction/destination/connection assigned on inbound after msgobj creation as appropriate
            Case "2"
                GetMsgObj = New CMessage2_ResendRequest(enuSendTo.enuServer, "", sData, bRawMessage) 'direction/destination/connection assigned on inbound after msgobj creation as appropriate
            Case "3"
                GetMsgObj = New CMessage3_Reject(enuSendTo.enuServer, "", sData, bRawMessage) 'direction/destination/connection assigned on inbound after msgobj creation as appropriate
            Case "4"
                GetMsgObj = New CMessage4_SequenceReset(enuSendTo.enuServer, "", sData, bRawMessage) 'direction/destination/connection assigned on inbound after msgobj creation as appropriate
            Case "5"
                GetMsgObj = New CMessage5_Logout(enuSendTo.enuServer, "", sData, bRawMessage) 'direction/destination/connection assigned on inbound after msgobj creation as appropriate
            Case "8"
                GetMsgObj = New CMessage8_ExecutionReport(enuSendTo.enuServer, "", sData, bRawMessage) 'direction/destination/connection assigned on inbound after msgobj creation as appropriate
            Case "9"
                GetMsgObj = New CMessage9_OrderCancelReject(enuSendTo.enuServer, "", sData, bRawMessage) 'direction/destination/connection assigned on inbound after msgobj creation as appropriate
            Case "A"
                GetMsgObj = New CMessageA_Logon(enuSendTo.enuServer, "", sData, bRawMessage) 'direction/destination/connection assigned on inbound after msgobj creation as appropriate
            Case "C"
                GetMsgObj = New CMessageC_EMail(enuSendTo.enuServer, "", sData, bRawMessage) 'direction/destination/connection assigned on inbound after msgobj creation as appropriate
            Case "D"
                GetMsgObj = New CMessageD_OrderSingle(enuSendTo.enuServer, "", sData, bRawMessage, bGXisIB) 'direction/destination/connection assigned on inbound after msgobj creation as appropriate
            Case "F"
                GetMsgObj = New CMessageF_OrderCancel(enuSendTo.enuServer, "", sData, bRawMessage) 'direction/destination/connection assigned on inbound after msgobj creation as appropriate
            Case "G"
                GetMsgObj = New CMessageG_OrderCancelReplace(enuSendTo.enuServer, "", sData, bRawMessage) 'direction/destination/connection assigned on inbound after msgobj creation as appropriate
            Case "Xa"
                GetMsgObj = New CMessageXa_Routes(enuSendTo.enuServer, "", sData, bRawMessage) 'direction/destination/connection assigned on inbound after msgobj creation as appropriate
            Case "Xb"
                GetMsgObj = New CMessageXb_Accounts(enuSendTo.enuServer, "", sData, bRawMessage) 'direction/destination/connection assigned on inbound after msgobj creation as appropriate
            Case "Xc"
                GetMsgObj = New CMessageXc_PositionUpdate(enuSendTo.enuServer, "", sData, bRawMessage) 'direction/destination/connection assigned on inbound after msgobj creation as appropriate
            Case "Xd"
                GetMsgObj = New CMessageXd_AccountUpdate(enuSendTo.enuServer, "", sData, bRawMessage) 'direction/destination/connection assigned on inbound after msgobj creation as appropriate
            Case "Xe"
                GetMsgObj = New CMessageXe_Order(enuSendTo.enuServer, "", sData, bRawMessage) 'direction/destination/connection assigned on inbound after msgobj creation as appropriate
            Case Else
                ' The throw is inside the same Try, so it reaches the caller only if
                ' FilterNativeException rejects it. Otherwise it is logged and Nothing is
                ' returned.
                Throw New ArgumentException("Unknown message type: " & sMessageType)
        End Select
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
End Function

Public Shared Function FormatMessage(nTCPDirection As enuTCPDirection, dTCPTime As Date, sUserID As String, sAccount As String, sIPAddress As String, sMessage As String) As String
    Dim sNativeExceptionInfo As String = String.Empty
    Try
        Dim sDirection As String
        Select Case nTCPDirection
            Case enuTCPDirection.enuNotSet
                sDirection = "UNKN"
            Case enuTCPDirection.enuSEND
                sDirection = "SEND"
            Case enuTCPDirection.enuSENDFAILED
                sDirection = "SENDFAILED"
            Case enuTCPDirection.enuRCVD
                sDirection = "RCVD"
            Case enuTCPDirection.enuException
                sDirection = "EXCP"
            Case Else
                sDirection = "????"
        End Select

        ' The seven-digit fraction follows a colon, not a dot, e.g. "01/02/2024 13:05:09:1234567".
        ' The six parts are joined with Chr(1), the same separator used between message fields.
        FormatMessage = Format(dTCPTime, "MM/dd/yyyy HH:mm:ss:fffffff") & Chr(1) & sDirection & Chr(1) & sUserID & Chr(1) & sAccount & Chr(1) & sIPAddress & Chr(1) & sMessage
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
End Function

Protected Function GetField(ByVal sTag As String) As String
    ' Both shorter overloads end in the group-aware version with nGroup 0, which returns the first
    ' match anywhere in the message.
    Return GetField(sTag, "")
End Function

Protected Function GetField(ByVal sTag As String, sDefaultValue As String) As String
    Return GetField(sTag, 0, sDefaultValue)
End Function

Protected Function GetField(ByVal sTag As String, nGroup As Integer, ByVal sDefaultValue As String) As String
    Dim nGroupCounter As Integer = -1, nLoop As Integer
    ' Splitting happens once per message text. If msMessage is Nothing, the Split call throws
    ' here, and there is no Try in this method, so the caller's handler deals with it.
    If masFields Is Nothing Then masFields = msMessage.Split(Chr(1))
    For nLoop = 0 To masFields.Length - 1
        ' Group counting only runs when a group is requested. The counter starts at -1, so the
        ' first "600=" field makes it 0 and the second makes it 1.
        If nGroup > 0 AndAlso masFields(nLoop).StartsWith("600=", StringComparison.CurrentCulture) Then
            nGroupCounter += 1
        End If
        ' Appending "=" keeps tag "34" from matching a field such as "340=5".
        If masFields(nLoop).StartsWith(sTag & "=", StringComparison.CurrentCulture) Then
            ' Worked example: in "600=A|1=X|600=B|1=Y", GetField("1", 1, "") skips 1=X because the
            ' counter is 0 there, and returns "Y" after the second "600=" raises the counter to 1.
            If nGroup = 0 OrElse nGroup = nGroupCounter Then
                ' InStr gives the 1-based position of "=", which is the 0-based index just past
                ' it. For "34=12", InStr returns 3 and Substring(3) returns "12".
                Return masFields(nLoop).Substring(InStr(masFields(nLoop), "="))
            End If
        End If
    Next nLoop
    ' Reached when no field matches, including when the tag exists only outside the requested
    ' group.
    Return sDefaultValue
End Function

Public ReadOnly Property PosDuplicate() As Boolean
    Get
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            ' The text compare accepts "Y" or "y". An absent field 43 reads as "" and gives False.
            PosDuplicate = (StrComp(GetField("43"), "Y", vbTextCompare) = 0)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Get
End Property

Protected Function ToStringBase(sCustomDescription As String) As String
    ' Output has the form "<seq> <name padded to 20> [POSDUP ]<description>". It relies only on
    ' fields in the text, so it still works for messages with no in-memory routing set.
    Return CStr(RcvdSeqNumber()) & " " & Name.PadRight(20, " "c) & " " & TIIf(PosDuplicate, "POSDUP ", "") & sCustomDescription  'NOTE: We need this for SEND failures
End Function

Private Function GetCustomMsg() As String
    ' Header tags are searched in this order. Each search starts from where the last hit was
    ' found, so the order decides which tags can still be found.
    Dim aDefaultList() As String = {"49", "56", "34", "43", "52", "50", "122", "97", "115", "128", "57"}

    Dim nInstr As Integer, nCurrPos As Integer = 1, nNextPos As Integer, sTemp As String, nLoop As Integer
    ' Drops the last seven characters before searching. Text shorter than seven characters makes
    ' Substring throw; this method has no Try, so MessageCustom's handler receives that exception.
    sTemp = msMessage.Substring(0, msMessage.Length - 7)
    For nLoop = 0 To aDefaultList.Length - 1
        nNextPos = InStr(nCurrPos, sTemp, Chr(1) & aDefaultList(nLoop) & "=")
        ' InStr returns 0 when a tag is missing, and a hit is never below the start position, so
        ' nCurrPos only moves forward, to the separator before the latest listed tag found.
        If nNextPos > nCurrPos Then nCurrPos = nNextPos
    Next nLoop
    ' Moves to the separator that ends that last header field. If there is none, InStr returns 0
    ' and the whole trimmed text is returned.
    nCurrPos = InStr(nCurrPos + 1, sTemp, Chr(1))
    ' The 1-based separator position is the 0-based index just past it. Example: in
    ' "35=D|49=A|34=7|55=X", tag 49 is found at 5 and tag 34 at 10, the next separator is at 15,
    ' and "55=X" is returned.
    Return sTemp.Substring(nCurrPos)
End Function

''' <summary>
''' Returns sMsg unchanged, so callers get back exactly the text they pass in, whatever oMsg and
''' bEncode hold.
''' </summary>
Public Shared Function ChangeOrderIDs(sMsg As String, oMsg As CMessage, bEncode As Boolean) As String
    Dim sNativeExceptionInfo As String = String.Empty
    Try
        ChangeOrderIDs = sMsg
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
End Function

End Class
