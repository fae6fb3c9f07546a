''' <summary>
''' The messages' constructors. A message is made in one of two ways: from text (the received
''' message as it came off the wire when bRawMessage is True, as CMessage.GetMsgObj makes it), or
''' for sending from the values its CreateMsg takes, which builds the body that
''' CFixConnection.SendMsg puts behind the session header.
''' </summary>
Partial Public Class CMessage
    ''' <summary>
    ''' Lets a derived message be built without going through the four-value constructor below, in
    ''' which case the destination, text and raw flag keep their type defaults (Nothing, False and
    ''' the enum's zero value).
    ''' </summary>
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Every other constructor in this file chains to this one, so the four fields are set before
    ''' any derived constructor body runs. That order matters for the account, position and order
    ''' messages, whose bodies read field 9757 out of msMessage straight after this call.
    ''' </summary>
    Protected Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sMessage As String, ByVal bRawMessage As Boolean)
        mnSendToType = nSendToType
        msSendTo = sSendTo
        msMessage = sMessage
        ' Each build-from-values constructor below passes False here. The text constructors pass
        ' on whatever flag their caller gives.
        mbRawMessage = bRawMessage
    End Sub
End Class

Partial Public Class CMessage0_Heartbeat
    ''' <summary>
    ''' Text path: sData is stored unchanged as the message text, and nothing is parsed here.
    ''' </summary>
    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sData As String, ByVal bRawMessage As Boolean)
        MyBase.New(nSendToType, sSendTo, sData, bRawMessage)
    End Sub

    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal bWithID As Boolean, ByVal sMsgID As String)
        ' CreateMsg is evaluated as an argument to the base constructor, before the object exists,
        ' so it can work only from the values passed to it.
        MyBase.New(nSendToType, sSendTo, CreateMsg(bWithID, sMsgID), False)
    End Sub
End Class

Partial Public Class CMessage1_TestRequest
    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sData As String, ByVal bRawMessage As Boolean)
        MyBase.New(nSendToType, sSendTo, sData, bRawMessage)
    End Sub

    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sMsgID As String)
        ' Only the request ID goes into the body. Destination and send type are kept by the base
        ' constructor, not written by CreateMsg.
        MyBase.New(nSendToType, sSendTo, CreateMsg(sMsgID), False)
    End Sub
End Class

Partial Public Class CMessage2_ResendRequest
    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sData As String, ByVal bRawMessage As Boolean)
        MyBase.New(nSendToType, sSendTo, sData, bRawMessage)
    End Sub

    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal nStart As Integer, ByVal nEnd As Integer)
        ' nStart and nEnd go to CreateMsg unchecked, so any ordering or range rule between them is
        ' left to CreateMsg.
        MyBase.New(nSendToType, sSendTo, CreateMsg(nStart, nEnd), False)
    End Sub
End Class

Partial Public Class CMessage3_Reject
    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sData As String, ByVal bRawMessage As Boolean)
        MyBase.New(nSendToType, sSendTo, sData, bRawMessage)
    End Sub

    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sRejectDetails As String, ByVal nRejectReason As Integer, ByVal sUserID As String)
        MyBase.New(nSendToType, sSendTo, CreateMsg(sRejectDetails, nRejectReason), False)
        ' UserID is assigned only after the text is built, so sUserID never reaches CreateMsg and
        ' only rides along with the object. The text constructor above leaves it unset.
        UserID = sUserID
    End Sub
End Class

Partial Public Class CMessage4_SequenceReset
    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sData As String, ByVal bRawMessage As Boolean)
        MyBase.New(nSendToType, sSendTo, sData, bRawMessage)
    End Sub

    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal bGapFill As Boolean, ByVal nNewSeqNumber As Integer)
        ' bGapFill and nNewSeqNumber go only into the body. Neither is kept in a field here.
        MyBase.New(nSendToType, sSendTo, CreateMsg(bGapFill, nNewSeqNumber), False)
    End Sub
End Class

Partial Public Class CMessage5_Logout
    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sData As String, ByVal bRawMessage As Boolean)
        MyBase.New(nSendToType, sSendTo, sData, bRawMessage)
    End Sub

    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String)
        ' The logout body takes no values, so CreateMsg is called with no arguments.
        MyBase.New(nSendToType, sSendTo, CreateMsg(), False)
    End Sub
End Class

Partial Public Class CMessage8_ExecutionReport
    ''' <summary>
    ''' This class has only the text constructor, so an execution report is made from given text
    ''' rather than from values.
    ''' </summary>
    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sData As String, ByVal bRawMessage As Boolean)
        MyBase.New(nSendToType, sSendTo, sData, bRawMessage)
    End Sub
End Class

Partial Public Class CMessage9_OrderCancelReject
    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sData As String, ByVal bRawMessage As Boolean)
        MyBase.New(nSendToType, sSendTo, sData, bRawMessage)
    End Sub
End Class

Partial Public Class CMessageA_Logon
    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sData As String, ByVal bRawMessage As Boolean)
        MyBase.New(nSendToType, sSendTo, sData, bRawMessage)
    End Sub

    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal bResetSequenceNumbers As Boolean, ByVal nHeartbeatInterval As Integer, ByVal sWELRITECUserID As String)
        ' The short logon form takes three values, and sWELRITECUserID is passed through as given.
        MyBase.New(nSendToType, sSendTo, CreateMsg(bResetSequenceNumbers, nHeartbeatInterval, sWELRITECUserID), False)
    End Sub

    ''' <summary>The client's logon: sProduct and sCapabilities are the program's name and date version.</summary>
    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sFIXPassword As String, ByVal sUserID As String, ByVal sPassword As String, ByVal bResetSequenceNumbers As Boolean, ByVal nHeartbeatInterval As Integer, ByVal sProduct As String, ByVal sCapabilities As String, ByVal sComputerName As String, ByVal nBuildVersion As Integer, ByVal abPublicKey As Byte())
        ' All ten logon values, including the public key bytes, go straight into CreateMsg. None
        ' of them is also stored in a field by this constructor.
        MyBase.New(nSendToType, sSendTo, CreateMsg(sFIXPassword, sUserID, sPassword, bResetSequenceNumbers, nHeartbeatInterval, sProduct, sCapabilities, sComputerName, nBuildVersion, abPublicKey), False)
    End Sub
End Class

Partial Public Class CMessageC_EMail
    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sData As String, ByVal bRawMessage As Boolean)
        MyBase.New(nSendToType, sSendTo, sData, bRawMessage)
    End Sub

    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sSubject As String, ByVal sUniqueID As String)
        ' This shorter form gives CreateMsg only a subject and unique ID. The overload below adds
        ' a payload and a final destination separate from sSendTo.
        MyBase.New(nSendToType, sSendTo, CreateMsg(sSubject, sUniqueID), False)
    End Sub

    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sSubject As String, ByVal sUniqueID As String, ByVal sData As String, ByVal nFinalDestinationType As enuSendTo, ByVal sFinalDestination As String)
        ' nFinalDestinationType and sFinalDestination are written into the body, while nSendToType
        ' and sSendTo only go to the base fields.
        MyBase.New(nSendToType, sSendTo, CreateMsg(sSubject, sUniqueID, sData, nFinalDestinationType, sFinalDestination), False)
    End Sub
End Class

Partial Public Class CMessageD_OrderSingle
    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sData As String, ByVal bRawMessage As Boolean, ByVal bGXisIB As Boolean)
        MyBase.New(nSendToType, sSendTo, sData, bRawMessage)
        ' The text path stores the flag too, so a received order keeps the same bGXisIB setting as
        ' one built for sending.
        mbGXisIB = bGXisIB
    End Sub

    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sCustomerAccount As String, ByVal sOrderID As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String,
                   ByVal sSecurityType As String, ByVal dOptFutExpiration As Date, ByVal bOptCall As Boolean, ByVal dOptStrikePrice As Double, ByVal nOrderQuantity As Integer, ByVal sOrderDirection As String,
                   ByVal sOrderType As Char, ByVal sTIF As Char, ByVal dGoodTillDate As Date, ByVal dLimitPrice As Double, ByVal dStopPrice As Double, ByVal sOrderRoute As String, ByVal sExecInstructions As String,
                   ByVal bHidden As Boolean, ByVal sOCAGroupID As String, ByVal dUTCTransactionTime As Date, ByVal bGXisIB As Boolean)
        MyBase.New(nSendToType, sSendTo, CreateMsg(sCustomerAccount, sOrderID, sSymbol, sCountry, sExchange, sSecurityType, dOptFutExpiration, bOptCall, dOptStrikePrice, nOrderQuantity, sOrderDirection,
                                                   sOrderType, sTIF, dGoodTillDate, dLimitPrice, dStopPrice, sOrderRoute, sExecInstructions, bHidden, sOCAGroupID, dUTCTransactionTime, bGXisIB), False)
        ' bGXisIB is used twice: CreateMsg shapes the body with it, and the field keeps it after
        ' the base constructor returns.
        mbGXisIB = bGXisIB
    End Sub

    ''' <summary>A multi-leg order: the legs' symbols, types, options, quantities and sides in the arrays.</summary>
    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sCustomerAccount As String, ByVal sOrderID As String, ByVal sSide As String, ByVal asSymbols As String(), ByVal sCountry As String,
                   ByVal asSecurityType As String(), ByVal adOptFutExpiration As Date(), ByVal abOptCall As Boolean(), ByVal adOptStrikePrice As Double(), ByVal nOrderQuantity As Integer, ByVal anOrderQuantity As Integer(),
                   ByVal asOrderDirection As String(), ByVal sOrderType As Char, ByVal sTIF As Char, ByVal dGoodTillDate As Date, ByVal dLimitPrice As Double, ByVal dStopPrice As Double, ByVal sOrderRoute As String,
                   ByVal sExecInstructions As String, ByVal bHidden As Boolean, ByVal sOCAGroupID As String, ByVal dUTCTransactionTime As Date, ByVal bGXisIB As Boolean)
        ' nOrderQuantity is passed alongside the per-leg anOrderQuantity array. No length check
        ' between the leg arrays is made here, so any mismatch reaches CreateMsg as is.
        MyBase.New(nSendToType, sSendTo, CreateMsg(sCustomerAccount, sOrderID, sSide, asSymbols, sCountry, asSecurityType, adOptFutExpiration, abOptCall, adOptStrikePrice, nOrderQuantity, anOrderQuantity,
                                                   asOrderDirection, sOrderType, sTIF, dGoodTillDate, dLimitPrice, dStopPrice, sOrderRoute, sExecInstructions, bHidden, sOCAGroupID, dUTCTransactionTime, bGXisIB), False)
        ' The flag is kept the same way as for a single order.
        mbGXisIB = bGXisIB
    End Sub
End Class

Partial Public Class CMessageF_OrderCancel
    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sData As String, ByVal bRawMessage As Boolean)
        MyBase.New(nSendToType, sSendTo, sData, bRawMessage)
    End Sub

    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sCustomerAccount As String, ByVal sOrderID As String, ByVal sOrderIDToCancel As String, ByVal sSymbol As String, ByVal sCountry As String,
                   ByVal sExchange As String, ByVal sSecurityType As String, ByVal sOrderDirection As String, ByVal nQuantity As Integer, ByVal dUTCTransactionTime As Date)
        ' The cancel body carries both the new order ID and the ID being cancelled, plus side and
        ' quantity, but no prices or order type.
        MyBase.New(nSendToType, sSendTo, CreateMsg(sCustomerAccount, sOrderID, sOrderIDToCancel, sSymbol, sCountry, sExchange, sSecurityType, sOrderDirection, nQuantity, dUTCTransactionTime), False)
    End Sub
End Class

Partial Public Class CMessageG_OrderCancelReplace
    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sData As String, ByVal bRawMessage As Boolean)
        MyBase.New(nSendToType, sSendTo, sData, bRawMessage)
    End Sub

    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sCustomerAccount As String, ByVal sOrderID As String, ByVal sOrderIDToCancel As String, ByVal sSymbol As String, ByVal sCountry As String,
                   ByVal sExchange As String, ByVal sSecurityType As String, ByVal dOptFutExpirationDate As Date, ByVal bOptCall As Boolean, ByVal dOptStrikePrice As Double, ByVal nOrderQuantity As Integer,
                   ByVal sOrderDirection As String, ByVal sOrderType As Char, ByVal sTIF As Char, ByVal dGoodTillDate As Date, ByVal dLimitPrice As Double, ByVal dStopPrice As Double, ByVal sOrderRoute As String,
                   ByVal sExecInstructions As String, ByVal bHidden As Boolean, ByVal dUTCTransactionTime As Date, ByVal bGXisIB As Boolean)
        ' An empty string fills CreateMsg's OCA group slot, since a replace takes no group.
        ' bGXisIB reaches CreateMsg here but is not stored in a field on this path.
        MyBase.New(nSendToType, sSendTo, CreateMsg(sCustomerAccount, sOrderID, sOrderIDToCancel, sSymbol, sCountry, sExchange, sSecurityType, dOptFutExpirationDate, bOptCall, dOptStrikePrice, nOrderQuantity,
                                                   sOrderDirection, sOrderType, sTIF, dGoodTillDate, dLimitPrice, dStopPrice, sOrderRoute, sExecInstructions, bHidden, "", dUTCTransactionTime, bGXisIB), False)
    End Sub
End Class

Partial Public Class CMessageXa_Routes
    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sData As String, ByVal bRawMessage As Boolean)
        MyBase.New(nSendToType, sSendTo, sData, bRawMessage)
    End Sub
End Class

''' <summary>The account records in 9757 (one a line), each made into a CGXTAccount keyed by its number.</summary>
Partial Public Class CMessageXb_Accounts
    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sData As String, ByVal bRawMessage As Boolean)
        MyBase.New(nSendToType, sSendTo, sData, bRawMessage)
        ' The dictionary is created fresh for each message, so it holds only the accounts in this
        ' message's text.
        mcolAccounts = New Dictionary(Of String, CGXTAccount)
        ' Records are split on CRLF with empty entries removed. So "A...\r\n\r\nB...\r\n" yields
        ' two records, and a trailing or doubled line break adds no account.
        For Each sRecord As String In GetField("9757").Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim oAccount As New CGXTAccount(sRecord, CFixServer.enuCreationSource.enuFixMessage)
            ' The indexer assignment replaces rather than adds. If two records share an account
            ' number, the later one wins and no exception is raised.
            mcolAccounts(oAccount.AccountNumber) = oAccount
        Next
    End Sub
End Class

Partial Public Class CMessageXc_PositionUpdate
    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sData As String, ByVal bRawMessage As Boolean)
        MyBase.New(nSendToType, sSendTo, sData, bRawMessage)
        ' Nothing is passed for the futures symbol collection, so the position's
        ' mcolFuturesSymbols stays Nothing. Any orders after Chr(4) in field 9757 are parsed into
        ' the position by its constructor.
        moPosition = New CGXTPosition(GetField("9757"), CFixServer.enuCreationSource.enuFixMessage, Nothing)
    End Sub
End Class

Partial Public Class CMessageXd_AccountUpdate
    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sData As String, ByVal bRawMessage As Boolean)
        MyBase.New(nSendToType, sSendTo, sData, bRawMessage)
        ' The whole of field 9757 is one account record. Any positions after ChrW(2) are added to
        ' the account by its constructor.
        moAccount = New CGXTAccount(GetField("9757"), CFixServer.enuCreationSource.enuFixMessage)
    End Sub
End Class

Partial Public Class CMessageXe_Order
    Public Sub New(ByVal nSendToType As enuSendTo, ByVal sSendTo As String, ByVal sData As String, ByVal bRawMessage As Boolean)
        MyBase.New(nSendToType, sSendTo, sData, bRawMessage)
        ' Field 9757 holds one ';'-separated order. Its fill count decides where the later fields,
        ' such as DateReceived and the cancel ID, are read from.
        moOrder = New CGXTOrder(GetField("9757"))
    End Sub
End Class
