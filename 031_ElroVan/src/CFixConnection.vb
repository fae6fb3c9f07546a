' Carries one FIX session over a CFixSocket. Outgoing CMessage objects are turned into framed FIX
' byte strings (header, body length, sequence number, checksum) and queued, while incoming bytes
' are read off the socket, checked, parsed into CMessage objects and queued for the application.
' The owning server calls DoTransfer on a worker thread, which first drains the outgoing queue to
' the socket and then pulls whole messages from it; HasWork and Dispatched let that server decide
' when to run it again. Application threads put messages in through AddMsgToSend or SendMsg and
' take them out through DataAvailable and ReadMsg, and each shared queue, counter and the socket
' is guarded by its own ReaderWriterLockSlim. Once an RSA public key has been supplied, GetSSLKey
' offers a per-connection AES key, and after SecureSSL is set every frame is wrapped by
' EncryptData and unwrapped by DecryptData; Disconnect only raises a flag that the worker thread
' acts on later.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports ZenveLor.modOTError
Imports ElroVan.CMessage
Imports VelnoMex.modUtility

Public Class CFixConnection
   ''' <summary>
   ''' Starting capacity of moSendQueue; the queue still grows past it.
   ''' </summary>
   Private Const INITIALQUEUECAPACITY As Integer = 100

   ''' <summary>
   ''' Selects which possible-duplicate tags the status-taking SendMsg overload adds: none for
   ''' enuNew, 43=Y for both resend kinds, plus 97=Y for an application resend or 122=&lt;original
   ''' sending time&gt; for a resend request.
   ''' </summary>
   Friend Enum enuMsgStatus
      enuNew
      enuResendRequest
      enuApplicationResend
   End Enum

   ''' <summary>
   ''' Milliseconds the worker sleeps after a socket exception on a connect-style connection, so a
   ''' dead link is not retried in a tight loop.
   ''' </summary>
   Private Const SOCKETEXCEPTIONSLEEPAMOUNT As Integer = 250

   ''' <summary>
   ''' Stored and returned through RSAEncryptionMethod; nothing in this class branches on its value.
   ''' </summary>
   Private msEncryptionMethod As String = "RSA"
   Private mabPublicKey() As Byte ' public key received from server for the RSA encryption method

   ''' <summary>
   ''' AES key size in bits; it also appears in the 8=SSL256 header and the AES256: key prefix, and
   ''' CalculateCheckSum uses the same value, 256, as its modulus.
   ''' </summary>
   Private Const mnAESKEYSIZE As Integer = 256
   ''' <summary>
   ''' Regenerated by InitializeSSL on construction and on every Connect. EncryptData replaces its
   ''' IV for each outgoing frame and DecryptData overwrites the IV with the one carried in each
   ''' incoming frame, so both directions share this one object.
   ''' </summary>
   Private moAES As AesManaged
   ''' <summary>
   ''' While true, WriteToSocket encrypts every outgoing frame; ResetSSL and InternalDisconnect
   ''' clear it.
   ''' </summary>
   Private mbSecureSSL As Boolean ' set to true after SSL information has been received from the server and the initial response has been received from Transcend, for this connection, during the current session

   ''' <summary>
   ''' Session identifiers fixed at construction: FIXVERSION follows 8=FIX. in every header, and the
   ''' others fill tags 56, 49, 50, 115 and 109 in SendMsg.
   ''' </summary>
   Private ReadOnly FIXVERSION As String
   Private ReadOnly TARGETCOMPID As String
   Private ReadOnly SENDERCOMPANYID As String
   Private ReadOnly SENDERSUBID As String
   Private ReadOnly ONBEHALFOFCOMPID As String
   Private ReadOnly CANADACLIENTID As String
   Private ReadOnly msConfigName As String
   ''' <summary>
   ''' Connection style. enuTCPListenMulti changes how received messages get their user and
   ''' destination, and enuTCPConnect adds a pause after socket errors.
   ''' </summary>
   Private ReadOnly mnDoType As CFixServer.enuDoType
   ''' <summary>
   ''' When true, outgoing messages are sent as raw CMessage.Message text without FIX framing, and
   ''' incoming data is read as a fixed 22-byte logon request.
   ''' </summary>
   Private ReadOnly mbPolicySilverlight As Boolean
   Private ReadOnly mbMaster As Boolean

   ''' <summary>
   ''' Concatenated directly with "Database\" when sequence numbers are saved, so it must end with a
   ''' path separator.
   ''' </summary>
   Private ReadOnly msRootPath As String

   ''' <summary>
   ''' When true, SendMsg adds tag 9753 carrying the message's UserID.
   ''' </summary>
   Private ReadOnly mbIncludeUserID As Boolean

   Private mnTraceLevel As Integer
   Private moLog As CFixServer
   ''' <summary>
   ''' Optional second log that receives only messages whose LogForOATS flag is set, in both
   ''' directions.
   ''' </summary>
   Private moOATSLog As CFixServer
   ''' <summary>
   ''' When true, SendMsg still assigns and advances a sequence number but never queues the bytes
   ''' for the socket.
   ''' </summary>
   Private mbSkipSendingMessage As Boolean

   ''' <summary>
   ''' Passed to GetMsgObj for every received message; SendMsg takes a separate parameter instead.
   ''' </summary>
   Private mbGXisIB As Boolean

   '------------------------------------------------------------------------------------------
   'THREAD SAFE
   '   This is ONLY to be changed by the thread that OWNS THIS OBJECT
   '------------------------------------------------------------------------------------------
   Private msConnectionID As String

   '------------------------------------------------------------------------------------------
   'THREAD SAFE
   '   This is ONLY to be changed under the protection of moSocketStreamLock (write lock)
   '   Interrogation of this object MUST happen under the protection of moSocketStreamLock (read lock)
   '   To get this object:  To ensure that the object has the expected value, get it a moSocketStreamLock (read or write lock)
   '   To set this object:  Use a moSocketStreamLock (write lock)
   '------------------------------------------------------------------------------------------
   Private moSocket As CFixSocket
   ''' <summary>
   ''' Guards moSocket and the read and write calls made on it. WriteToSocket takes the write lock
   ''' once per chunk, while ReadFromSocket holds it for a whole message.
   ''' </summary>
   Private moSocketStreamLock As New ReaderWriterLockSlim
   ''' <summary>
   ''' Remote address strings cached by the Socket setter; they are empty when no socket is
   ''' attached.
   ''' </summary>
   Private msRemoteIPAddress As String
   Private msRemoteIPAddressPure As String

   '------------------------------------------------------------------------------------------
   'THREAD SAFE and need to be synched to UI thread
   '------------------------------------------------------------------------------------------
   Private mnSendSeqNumber As Integer
   ''' <summary>
   ''' Held while a sequence number is assigned and the frame is queued, so the order of moToSocket
   ''' matches the order of sequence numbers.
   ''' </summary>
   Private moSendSeqNumberLock As New ReaderWriterLockSlim

   '------------------------------------------------------------------------------------------
   'THREAD SAFE and need to be synched to UI thread
   '------------------------------------------------------------------------------------------
   Private mbConnected As Boolean
   Private mbLoggedIn As Boolean
   ''' <summary>
   ''' Raised by Disconnect and consumed by DoTransfer, which does one more write and read before
   ''' calling InternalDisconnect.
   ''' </summary>
   Private mbDoDisconnect As Boolean    'Only for connect style connections

   '------------------------------------------------------------------------------------------
   'THREAD SAFE
   '   Interrogation / update against this variable ONLY happens against DataThread
   '------------------------------------------------------------------------------------------
   Private mnReadSeqNumber As Integer

   ''' <summary>
   ''' Six timestamps kept newest first. UpdateDenialCount shifts each one down a slot and stamps
   ''' slot 0 with the current time, and CleanDenialAttack starts the history over.
   ''' </summary>
   Private mdDateHundredMsg0 As Date
   Private mdDateHundredMsg1 As Date
   Private mdDateHundredMsg2 As Date
   Private mdDateHundredMsg3 As Date
   Private mdDateHundredMsg4 As Date
   Private mdDateHundredMsg5 As Date

   Private msGXTraderUserID As String = ""
   ''' <summary>
   ''' Set by SendMsg each time a message is framed, whether or not the frame is later written.
   ''' </summary>
   Private mdLastMsgSend As Date = Now
   ''' <summary>
   ''' Updated under moLastMsgReceivedLock when ReadMsg hands over a message, and reset by Connect.
   ''' </summary>
   Private mdLastMsgReceived As Date = Now
   Private moLastMsgReceivedLock As New ReaderWriterLockSlim

   '------------------------------------------------------------------------------------------
   'THREAD SAFE
   '   Interrogation of this object MUST happen under the protection of moDispatchLock
   '   To get this object:  To ensure that the object has the expected value, get it a moDispatchedLock (read or write lock)
   '   To set this object:  Use a moDispatchedLock (write lock)
   '------------------------------------------------------------------------------------------
   Private mbDispatched As Boolean
   Private moDispatchedLock As New ReaderWriterLockSlim

   '------------------------------------------------------------------------------------------
   'THREAD SAFE
   '------------------------------------------------------------------------------------------
   Private moFromSocket As New Queue(Of CMessage)
   ''' <summary>
   ''' Parsed incoming messages, including Nothing entries when a frame passed its checks but could
   ''' not be turned into an object. ReadFromSocket fills it; ReadMsg and DataAvailable read it.
   ''' </summary>
   Private moFromSocketLock As New ReaderWriterLockSlim

   '------------------------------------------------------------------------------------------
   'THREAD SAFE
   '------------------------------------------------------------------------------------------
   Private moToSocket As New Queue(Of CFixWorkMsg)
   ''' <summary>
   ''' Framed byte messages waiting for WriteToSocket; InternalDisconnect empties it, so anything
   ''' unsent is discarded.
   ''' </summary>
   Private moToSocketLock As New ReaderWriterLockSlim

   '------------------------------------------------------------------------------------------
   'THREAD SAFE
   '------------------------------------------------------------------------------------------
   Friend moSendQueue As Queue(Of CMessage)
   ''' <summary>
   ''' Filled by AddMsgToSend. The AutoResetEvent below releases one waiting thread per Set and then
   ''' resets itself.
   ''' </summary>
   Friend moSendLock As New ReaderWriterLockSlim
   Friend moSendSignal As New AutoResetEvent(False)

   ''' <summary>
   ''' Created with room for 1000 entries; ClearHistoricalMessages empties it and logs that it did
   ''' so.
   ''' </summary>
   Friend moHistoricalMessages As List(Of CMessage)
   ''' <summary>
   ''' Keys are CMessage.UniquePossibleDupeKey values, and AddProcessedMsg stores Nothing as every
   ''' value.
   ''' </summary>
   Private moProcessedMessage As SortedList(Of String, CMessage) 'CMessage may be nothing.  It is now used like a HashSet, and not a SortedList

   ''' <summary>
   ''' Stores the session identifiers and connection settings. The socket is attached later through
   ''' the Socket property, and the sequence counters start at zero until they are set.
   ''' </summary>
   Friend Sub New(ByVal sFIXVERSION As String _
                , ByVal sTARGETCOMPID As String _
                , ByVal sSENDERCOMPANYID As String _
                , ByVal sSENDERSUBID As String _
                , ByVal sONBEHALFOFCOMPID As String _
                , ByVal sCANADACLIENTID As String _
                , ByVal sROOTPATH As String _
                , ByVal sConnectionID As String _
                , ByVal sConfigName As String _
                , ByVal nDoType As CFixServer.enuDoType _
                , ByVal bPolicySilverlight As Boolean _
                , ByVal bMaster As Boolean _
                , ByVal bIncludeUserID As Boolean _
                , ByVal nTraceLevel As Integer _
                , ByVal oLog As CFixServer _
                , ByVal oOATSLog As CFixServer _
                , ByVal bGXisIB As Boolean)

      InitializeSSL() 'do this as soon as anything is constructed because it may be called later via a method of this and partially constructed objects cause problems

      FIXVERSION = sFIXVERSION
      TARGETCOMPID = sTARGETCOMPID
      SENDERCOMPANYID = sSENDERCOMPANYID
      SENDERSUBID = sSENDERSUBID
      ONBEHALFOFCOMPID = sONBEHALFOFCOMPID
      CANADACLIENTID = sCANADACLIENTID

      msRootPath = sROOTPATH
      msConnectionID = sConnectionID
      msConfigName = sConfigName
      mnDoType = nDoType
      mbPolicySilverlight = bPolicySilverlight
      mbMaster = bMaster

      mbIncludeUserID = bIncludeUserID

      mnTraceLevel = nTraceLevel
      moLog = oLog
      moOATSLog = oOATSLog

      mbGXisIB = bGXisIB

      moSendQueue = New Queue(Of CMessage)(INITIALQUEUECAPACITY)
      moHistoricalMessages = New List(Of CMessage)(1000)
      moProcessedMessage = New SortedList(Of String, CMessage)(1000)
   End Sub

   ''' <summary>
   ''' Queues a message for whatever thread waits on moSendSignal; exceptions accepted by
   ''' FilterNativeException are logged, not raised.
   ''' </summary>
   Public Sub AddMsgToSend(ByVal oMsg As CMessage)
      Dim sError As String = ""
      Dim bEnteredWriteLock As Boolean

      Try
         If oMsg Is Nothing Then Exit Sub

         ' A message is accepted when it targets an account or connection with a non-empty SendTo,
         ' or when it targets the server whatever SendTo holds; anything else is dropped silently.
         If (oMsg.SendToType <> CMessage.enuSendTo.enuAccount AndAlso oMsg.SendToType <> CMessage.enuSendTo.enuConnection) OrElse (oMsg.SendTo Is Nothing OrElse oMsg.SendTo.Length <= 0) Then
            If oMsg.SendToType <> CMessage.enuSendTo.enuServer Then
               Exit Sub
            End If
         End If

         ' IsWriteLockHeld is per thread, so a caller that already owns the write lock can enqueue
         ' without entering it again, which the lock's default no-recursion policy would reject
         ' with an exception. Only a lock taken here is released below.
         If Not moSendLock.IsWriteLockHeld Then
            bEnteredWriteLock = True
            moSendLock.EnterWriteLock()
         End If

         Try
            moSendQueue.Enqueue(oMsg)
         Finally
            If bEnteredWriteLock Then moSendLock.ExitWriteLock()
         End Try

         ' Signalled after the lock is released, so a woken consumer can take the lock at once.
         moSendSignal.Set()

      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
      End Try
   End Sub

   ''' <summary>
   ''' Takes the oldest received message. Queue.Dequeue throws on an empty queue, so callers check
   ''' DataAvailable first. A Nothing entry comes back as Nothing and does not move the
   ''' last-received time.
   ''' </summary>
   Friend Function ReadMsg() As CMessage
      Dim oMsg As CMessage = Nothing

      moFromSocketLock.EnterWriteLock()
      Try
         oMsg = moFromSocket.Dequeue
         If oMsg Is Nothing Then Return Nothing
      Finally
         moFromSocketLock.ExitWriteLock()
      End Try

      moLastMsgReceivedLock.EnterWriteLock()
      Try
         mdLastMsgReceived = Now
      Finally
         moLastMsgReceivedLock.ExitWriteLock()
      End Try

      Return oMsg
   End Function

   ''' <summary>
   ''' Builds the possible-duplicate tags for a resend, each ended by SOH (Chr(1)). For example,
   ''' enuResendRequest with time T gives 43=Y and 122=T, and enuApplicationResend gives 43=Y and
   ''' 97=Y.
   ''' </summary>
   Friend Sub SendMsg(ByVal oMsg As CMessage, ByVal nStatus As enuMsgStatus, ByVal sOrigSendingTime As String, ByVal bGXisIB As Boolean)
      Dim sCustomFIX As String

      sCustomFIX = _
        TIIf(nStatus <> enuMsgStatus.enuNew, "43=Y" & Chr(1), "") & _
        TIIf(nStatus = enuMsgStatus.enuApplicationResend, "97=Y" & Chr(1), "") & _
        TIIf(nStatus = enuMsgStatus.enuResendRequest, "122=" & sOrigSendingTime & Chr(1), "")

      SendMsg(oMsg, sCustomFIX, bGXisIB)
   End Sub

   ''' <summary>
   ''' Sends with no possible-duplicate tags.
   ''' </summary>
   Friend Sub SendMsg(ByVal oMsg As CMessage, ByVal bGXisIB As Boolean)
      SendMsg(oMsg, "", bGXisIB)
   End Sub

   ''' <summary>
   ''' Frames oMsg as FIX bytes and queues them for the worker thread; both public overloads end
   ''' here. The custom text passed in is placed after the standard header fields and before the
   ''' message's own fields.
   ''' </summary>
   Private Sub SendMsg(ByVal oMsg As CMessage, ByVal sCustomFIX As String, ByVal bGXisIB As Boolean)
      Dim abMsg() As Byte
      Dim nNumBytes As Integer
      Dim nChecksum As Integer
      Dim bCanadaMsg As Boolean
      Dim sBodyBeforeChecksum As String
      Dim sType As String
      Dim sMessage As String

      If oMsg Is Nothing Then Exit Sub

      mdLastMsgSend = Now

      ' The user tag is added only when the connection was built with bIncludeUserID and the
      ' message has a non-empty UserID.
      If mbIncludeUserID AndAlso Not oMsg.UserID Is Nothing AndAlso oMsg.UserID.Length > 0 Then sCustomFIX &= "9753=" & oMsg.UserID & Chr(1)

      ' Tags 9751 and 9752 carry the numeric SendToType and the SendTo value. Nexa-style
      ' connections never get them.
      If (oMsg.SendToType = CMessage.enuSendTo.enuAccount OrElse oMsg.SendToType = CMessage.enuSendTo.enuConnection) AndAlso Not IsNexaConnection() Then
         sCustomFIX &= "9751=" & CInt(oMsg.SendToType) & Chr(1) & "9752=" & oMsg.SendTo & Chr(1)
      End If

      ' Tag 109 with the configured client id goes only on new, cancel and cancel/replace orders
      ' over Nexa-style connections, and only when that id is non-empty.
      If IsNexaConnection() AndAlso CANADACLIENTID.Length > 0 Then
         If TypeOf oMsg Is CMessageD_OrderSingle OrElse TypeOf oMsg Is CMessageF_OrderCancel OrElse TypeOf oMsg Is CMessageG_OrderCancelReplace Then
            sCustomFIX &= "109=" & CANADACLIENTID & Chr(1)
         End If
      End If

      'Nexa fix session rules ban Custom FIX tags like 9753= and 9757=
      Dim sAdditionalAttributes As String
      ' On Nexa-style connections the message's own custom text is cut down by RemoveAllCustomTags
      ' before use.
      If IsNexaConnection() Then
         sAdditionalAttributes = RemoveAllCustomTags(oMsg.MessageCustom)
      Else
         sAdditionalAttributes = oMsg.MessageCustom
      End If


      ' The message gets the current counter and the counter then advances. With mnSendSeqNumber =
      ' 41, this message carries 34=41 and the next one gets 42.
      moSendSeqNumberLock.EnterWriteLock()
      Try
         oMsg.SendSeqNumber = mnSendSeqNumber
         mnSendSeqNumber += 1

         ' Silverlight policy connections send the plain message text; no header, length or
         ' checksum is added.
         If mbPolicySilverlight Then
            sMessage = oMsg.Message
            ReDim abMsg(sMessage.Length - 1)
            nNumBytes = StringToBytes(sMessage, abMsg, 0)
            sBodyBeforeChecksum = ""
         Else
            ' Tag 115 is added to the header unless the message fields contain a complete 167=FUT
            ' field, which only matches when SOH both precedes and follows it.
            bCanadaMsg = Not sAdditionalAttributes.Contains(Chr(1) & "167=FUT" & Chr(1))

            'GX gets multi leg messages differently and we need to pass the right information to the client so that it can know
            sType = oMsg.MsgType
            ' Only when bGXisIB is set on a Nexa-style connection, multi-leg new orders go out as
            ' type AB and multi-leg cancel/replace orders as type AC. The cancel/replace case also
            ' strips its leg fields.
            If bGXisIB AndAlso IsNexaConnection() Then
               Select Case sType
                  Case "D"
                     If DirectCast(oMsg, CMessageD_OrderSingle).IsMultiLeg Then sType = "AB"

                  Case "G"
                     With DirectCast(oMsg, CMessageG_OrderCancelReplace)
                        If .IsMultiLeg Then
                           sType = "AC"
                           'Must delete MLEG tags, as GX (contrary to FIX specs) uses the 555 tag which breaks MLEG, but they've instructed us that it's okay to send
                           '   only as long as we delete all of the MLEG groups on the sent message
                           sAdditionalAttributes = RemoveAllMLEGTags(sAdditionalAttributes)
                        End If
                     End With

               End Select
            End If

            ' The body runs in tag order 35, 34, 49, 50, 56, 52 (UTC, whole seconds), the optional
            ' 115, then the custom tags and the message fields. Its length is measured before 8=
            ' and 9= are put in front, as the FIX body length requires.
            sMessage = "35=" & sType & Chr(1) _
                     & "34=" & oMsg.SendSeqNumber & Chr(1) _
                     & "49=" & SENDERCOMPANYID & Chr(1) _
                     & "50=" & SENDERSUBID & Chr(1) _
                     & "56=" & TARGETCOMPID & Chr(1) _
                     & "52=" & Format(Now.ToUniversalTime, "yyyyMMdd-HH:mm:ss") & Chr(1) _
                     & If(bCanadaMsg, "115=" & ONBEHALFOFCOMPID & Chr(1), "") _
                     & sCustomFIX _
                     & sAdditionalAttributes

            sMessage = "8=FIX." & FIXVERSION & Chr(1) _
                 & "9=" & sMessage.Length & Chr(1) _
                 & sMessage

            'there could some unusual UTF characters in the message that are more than one byte... so it is better to calc the length in bytes and check the checksum in bytes.. as it is more accurate

            ReDim abMsg(sMessage.Length + 7 - 1)
            ' The buffer holds the framed text plus 7 bytes for the trailer 10=nnn and its SOH.
            ' ASCII encoding writes one byte per character, so nNumBytes equals sMessage.Length.
            nNumBytes = StringToBytes(sMessage, abMsg, 0)
            ' The checksum covers every byte before the trailer. For a byte sum of 1000 it is 1000
            ' Mod 256 = 232, written as 10=232.
            nChecksum = CalculateCheckSum(abMsg, nNumBytes)
            sBodyBeforeChecksum = "10=" & Format(nChecksum, "000") & Chr(1)
            nNumBytes += StringToBytes(sBodyBeforeChecksum, abMsg, nNumBytes)
         End If

         If mnTraceLevel = 3 Then
         End If

         If mnTraceLevel = 4 Then
         End If

         ' The frame is queued with account, user, logging flag, an order-flow flag that is true
         ' for new, cancel and cancel/replace orders, and the message itself. WriteToSocket uses
         ' these for the logon gate and for logging.
         If Not mbSkipSendingMessage Then
            moToSocketLock.EnterWriteLock()
            Try
               moToSocket.Enqueue(New CFixWorkMsg(abMsg, oMsg.Account, oMsg.UserID, oMsg.LogInMainAccountFile, TypeOf oMsg Is CMessageD_OrderSingle OrElse TypeOf oMsg Is CMessageF_OrderCancel OrElse TypeOf oMsg Is CMessageG_OrderCancelReplace, oMsg))
            Finally
               moToSocketLock.ExitWriteLock()
            End Try
         End If
      Finally
         moSendSeqNumberLock.ExitWriteLock()
      End Try

      ' Saved after the sequence lock is released, because SendSeqNumber takes a read lock that
      ' the lock would refuse while this thread still held the write lock.
      If (IsNexaConnection()) Then
         SaveSendSeqNumbers()
      End If

   End Sub

   ''' <summary>
   ''' Writes the next send number to be assigned, as plain text, to
   ''' &lt;root&gt;Database\&lt;config&gt;_SEND.txt, replacing earlier content. Failures accepted by
   ''' the filter are logged, not raised.
   ''' </summary>
   Public Sub SaveSendSeqNumbers()
      Dim sError As String = ""

      Try

         'save the send sequence number
         Dim sSendLogFilename As String = msRootPath & "Database\" & msConfigName & "_SEND.txt"
         File.WriteAllText(sSendLogFilename, SendSeqNumber.ToString())

      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
      End Try

   End Sub

   ''' <summary>
   ''' Does for the read counter what SaveSendSeqNumbers does for the send counter, writing to the
   ''' _READ.txt file.
   ''' </summary>
   Public Sub SaveReadSeqNumbers()
      Dim sError As String = ""

      Try

         'save the read sequence number
         Dim sReadLogFilename As String = msRootPath & "Database\" & msConfigName & "_READ.txt"
         System.IO.File.WriteAllText(sReadLogFilename, ReadSeqNumber.ToString())

      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
      End Try
   End Sub

   ''' <summary>
   ''' ASCII encoding turns each character into exactly one byte and replaces characters outside
   ''' ASCII. The returned count therefore equals sData.Length, and the target must have that much
   ''' room from nIndex.
   ''' </summary>
   Private Shared Function StringToBytes(ByVal sData As String, ByVal abBytes() As Byte, ByVal nIndex As Integer) As Integer
      Return Encoding.ASCII.GetBytes(sData, 0, sData.Length, abBytes, nIndex)
   End Function

   Private Shared Function BytesToString(ByVal abBytes() As Byte, ByVal nIndex As Integer, ByVal nLength As Integer) As String
      Return Encoding.ASCII.GetString(abBytes, nIndex, nLength)
   End Function

   ''' <summary>
   ''' Removes every listed field that is preceded by SOH. InStr is 1-based, so Substring(0, nStart)
   ''' keeps the leading SOH and Substring(nFinish) starts just past the field's closing SOH: SOH
   ''' 555=2 SOH 600=X SOH becomes SOH 600=X SOH. A field with no closing SOH is cut to the end of
   ''' the text.
   ''' </summary>
   Private Function RemoveAllMLEGTags(ByVal sMessage As String) As String
      '   This removes all MLEG TAGS from the message, in the format of: |TAG=
      Dim sList As String() = {"555", "600", "608", "609", "611", "612", "613", "623", "624", _
                               "564", "654"}

      For Each sTag As String In sList
         ' Each tag is searched again after every removal until none is left, so repeated groups
         ' are all removed.
         Do
            Dim nStart As Integer = InStr(sMessage, Chr(1) & sTag & "=")
            If nStart > 0 Then
               Dim nFinish As Integer = InStr(nStart + 1, sMessage, Chr(1))
               sMessage = sMessage.Substring(0, nStart) & If(nFinish > 0, sMessage.Substring(nFinish), "")
            End If
            If nStart <= 0 Then Exit Do
         Loop
      Next sTag

      Return sMessage
   End Function

   ''' <summary>
   ''' Returns only the text after the last custom field found. Each tag is searched from the latest
   ''' match onward, so an occurrence before an earlier tag's match is not seen. For SOH 1=A SOH
   ''' 9753=u SOH 58=x the result is 58=x, and with no match the text comes back unchanged.
   ''' </summary>
   Private Function RemoveAllCustomTags(ByVal sMessage As String) As String
      Dim bMLEG As Boolean

      '3rd parties will add other tags after the user ID and so we cannot remove all tags after the first custom FIX tag
      Dim sList As String() = {"9751", "9752", "9753", "9754", "9755", "9756", "9757"}

      Dim nOldStart As Integer = 1
      For Each sTag As String In sList
         Do
            Dim nStart As Integer = InStr(nOldStart + 1, sMessage, Chr(1) & sTag & "=")
            If nStart > nOldStart Then
               nOldStart = nStart
               bMLEG = True
            End If
            If nStart <= 0 Then Exit Do
         Loop
      Next sTag

      If bMLEG Then
         ' InStr gives the 1-based position of the SOH ending that field, which as a 0-based
         ' Substring start is the first character after it.
         nOldStart = InStr(nOldStart + 1, sMessage, Chr(1))
         sMessage = sMessage.Substring(nOldStart)
      End If

      Return sMessage
   End Function

   ''' <summary>
   ''' Nexa-style rules apply to exactly these two configuration names, compared case-sensitively.
   ''' </summary>
   Private Function IsNexaConnection() As Boolean
      If msConfigName = "NEXACONNECT" OrElse msConfigName = "IBCONNECT" Then Return True 'Second config is InteractiveBrokers

      Return False
   End Function

   Friend Sub ClearHistoricalMessages()
      moHistoricalMessages.Clear()

      If moLog IsNot Nothing Then moLog.AddMsgToLog("", CMessage.FormatMessage(CMessage.enuTCPDirection.enuNotSet, Now, "", "", RemoteIPAddress, "Clearing history queue."), False)
   End Sub

   Friend Sub ClearProcessedMessages()
      'Once we process a message, we may not need to keep the message in the buffer
      '  The Sequence check will ensure that we don't send duplicate messages in the case of a gap fill

      moProcessedMessage.Clear()
   End Sub

   ''' <summary>
   ''' Records the message's duplicate key once; a key already present is ignored.
   ''' </summary>
   Friend Sub AddProcessedMsg(ByVal oMsg As CMessage)
      'Once we process a message, we may not need to keep the message in the buffer
      '  The Sequence check will ensure that we don't send duplicate messages in the case of a gap fill

      Dim sUniqueKey As String = oMsg.UniquePossibleDupeKey
      If moProcessedMessage.ContainsKey(sUniqueKey) = False Then moProcessedMessage.Add(sUniqueKey, Nothing)
   End Sub

   Friend Function MsgHasBeenProcessed(ByVal oMsg As CMessage) As Boolean
      Return Me.moProcessedMessage.ContainsKey(oMsg.UniquePossibleDupeKey)
   End Function

   ''' <summary>
   ''' Starts a fresh SSL state with a new AES key, then resets the last-received time so idle
   ''' checks measure from now. A socket must already be attached through the Socket property.
   ''' </summary>
   Friend Sub Connect(ByVal sIPAddress As String, ByVal nPort As Integer)
      ResetSSL()
      InitializeSSL()
      mdLastMsgReceived = Now
      moSocket.Connect(sIPAddress, nPort)
   End Sub

   ''' <summary>
   ''' Only raises the flag. HasWork reports work while it is set, and DoTransfer later closes the
   ''' connection on the worker thread after one more write and read.
   ''' </summary>
   Friend Sub Disconnect()
      mbDoDisconnect = True
   End Sub

   ''' <summary>
   ''' Closes and drops the socket and clears the SSL and connection flags under the stream write
   ''' lock. It then empties both the byte and message queues, so unsent frames and unread messages
   ''' are lost.
   ''' </summary>
   Private Sub InternalDisconnect()
      'Internal helper functions for Connect / Disconnect... they actually do work now
      If moLog IsNot Nothing Then moLog.AddMsgToLog("", CMessage.FormatMessage(CMessage.enuTCPDirection.enuNotSet, Now, "", "", msRemoteIPAddress, "DISCONNECT"), False)

      moSocketStreamLock.EnterWriteLock()
      Try
         If moSocket IsNot Nothing Then
            moSocket.Close()
            moSocket = Nothing
         End If

         mbSecureSSL = False
         mabPublicKey = Nothing

         mbConnected = False 'for connect style it can connect again
         mbLoggedIn = False

      Finally
         moSocketStreamLock.ExitWriteLock()
      End Try

      moFromSocketLock.EnterWriteLock()
      Try
         moFromSocket.Clear()
      Finally
         moFromSocketLock.ExitWriteLock()
      End Try

      moToSocketLock.EnterWriteLock()
      Try
         moToSocket.Clear()
      Finally
         moToSocketLock.ExitWriteLock()
      End Try

   End Sub

   ''' <summary>
   ''' Reports work when frames are waiting to be written, a disconnect is pending, or the socket
   ''' has unread data. The socket check uses TryEnterReadLock(0), so it returns False at once if
   ''' another thread holds the stream write lock.
   ''' </summary>
   Friend Function HasWork() As Boolean
      Dim bAcquired As Boolean

      moToSocketLock.EnterReadLock()
      Try
         If moToSocket.Count > 0 Then Return True

         'If the connection is waiting to disconnect, return immediately without checking the socket
         If mbDoDisconnect Then Return True

      Finally
         moToSocketLock.ExitReadLock()
      End Try

      bAcquired = moSocketStreamLock.TryEnterReadLock(0)
      If Not bAcquired Then Return False
      Try
         If moSocket IsNot Nothing AndAlso moSocket.DataAvailable Then Return True

      Catch ex As Exception
         Return False

      Finally
         moSocketStreamLock.ExitReadLock()
      End Try

      Return False
   End Function

   ''' <summary>
   ''' DoTransfer clears this in its Finally block whatever happens, marking the connection free for
   ''' another pass.
   ''' </summary>
   Friend Property Dispatched() As Boolean 'Called by ANY THREAD
      Get
         moDispatchedLock.EnterReadLock()
         Try
            Return mbDispatched
         Finally
            moDispatchedLock.ExitReadLock()
         End Try
      End Get
      Set(ByVal value As Boolean)
         moDispatchedLock.EnterWriteLock()
         Try
            mbDispatched = value
         Finally
            moDispatchedLock.ExitWriteLock()
         End Try
      End Set
   End Property

   ''' <summary>
   ''' Runs one pass of work, writing first and then reading. When a disconnect is pending it writes
   ''' and reads once more before closing. Exceptions that escape are logged as the socket thread
   ''' dying, and Dispatched is cleared in every case.
   ''' </summary>
   Friend Sub DoTransfer(ByVal oState As Object) 'Called only by CFIXServer.ReadFromSocketThread

      Try
         WriteToSocket()

         ReadFromSocket()

         'Only after we have attempted to read one more time is it acceptable to disconnect from the socket
         If mbDoDisconnect Then
            mbDoDisconnect = False
            WriteToSocket() 'attempt to socket out any messages that are currently in the send queue
            ReadFromSocket() 'attempt to read the final messages that are sent by the remote system
            InternalDisconnect()
         End If

      Catch ex As Exception
         If moLog IsNot Nothing Then moLog.AddMsgToLog(ex, "", msConfigName, True, False) 'indicate that the socket thread died

      Finally
         Dispatched = False

      End Try

   End Sub

   ''' <summary>
   ''' Dequeues and writes one frame per pass until the queue is empty, the connection drops, or the
   ''' socket reports it is not connected. With no socket attached, frames stay queued until one is.
   ''' </summary>
   Private Sub WriteToSocket()
      Dim bSocketOperationsAreAllowed As Boolean
      Dim nLength As Integer
      Dim nOffset As Integer
      Dim oMsg As CFixWorkMsg
      Dim sMessage As String

      Do
         'This is the EXPECTED behavior.  In the case that mbConnect = True but moSocket is nothing the queues just fill up until we recover the connection
         If moSocket Is Nothing Then Exit Do

         'If the connection has gone down... do not try another send
         If Not mbConnected Then Exit Sub

         oMsg = Nothing
         moToSocketLock.EnterWriteLock()
         Try
            If moToSocket.Count > 0 Then
               oMsg = moToSocket.Dequeue
            End If
         Finally
            moToSocketLock.ExitWriteLock()
         End Try

         If oMsg IsNot Nothing Then

            ' On a Nexa-style connection, order-flow frames that arrive before logon are dequeued
            ' but not written. They are logged as failed and not requeued.
            If IsNexaConnection() AndAlso oMsg.IsOrderFlow AndAlso Not mbLoggedIn Then
               bSocketOperationsAreAllowed = False
            Else
               bSocketOperationsAreAllowed = True
               Dim abMessage() As Byte
               ' Encryption, with a fresh IV, happens only once SecureSSL is set; the logging
               ' below always uses the unencrypted bytes.
               If mbSecureSSL Then
                  abMessage = EncryptData(oMsg.DataBytes)
               Else
                  abMessage = oMsg.DataBytes
               End If
               nLength = abMessage.Length
               nOffset = 0

               ' Writes at most 8192 bytes per call and takes the stream lock for each chunk, so a
               ' 20000-byte frame goes out as 8192, 8192 and 3616. An exception marks the
               ' connection down, which ends this loop and the outer one.
               Do
                  moSocketStreamLock.EnterWriteLock()
                  Try
                     moSocket.Write(abMessage, nOffset, TIIf(nLength > 8192, 8192, nLength))

                  Catch ex As Exception
                     If moLog IsNot Nothing Then moLog.AddMsgToLog(ex, "", msConfigName, Not (mnDoType = CFixServer.enuDoType.enuTCPListenMulti), False)
                     mbConnected = False

                     'Prevent a tight loop that would churn the CPU as connect style messages would not flow through the EnqueueToFix call above
                     If mnDoType = CFixServer.enuDoType.enuTCPConnect Then Thread.Sleep(SOCKETEXCEPTIONSLEEPAMOUNT)
                  Finally
                     moSocketStreamLock.ExitWriteLock()
                  End Try
                  nOffset += TIIf(nLength > 8192, 8192, nLength)
                  nLength -= TIIf(nLength > 8192, 8192, nLength)
               Loop While mbConnected AndAlso nLength > 0
            End If

            ' The outcome is logged as not connected, refused before logon, or sent. Sent frames
            ' also go to the second log when their message asks for it.
            If moLog IsNot Nothing Then
               sMessage = BytesToString(oMsg.DataBytes, 0, oMsg.DataBytes.Length)

               If Not mbConnected Then
                  moLog.AddMsgToLog(oMsg.Account, CMessage.FormatMessage(CMessage.enuTCPDirection.enuSENDFAILED, Now, oMsg.UserID, oMsg.Account, msRemoteIPAddress, "(NotConnected) " & sMessage), oMsg.LogInMainAccountFile)

               ElseIf Not bSocketOperationsAreAllowed Then
                  moLog.AddMsgToLog(oMsg.Account, CMessage.FormatMessage(CMessage.enuTCPDirection.enuSENDFAILED, Now, oMsg.UserID, oMsg.Account, msRemoteIPAddress, "(OrderflowDisallowedPriorToLogon) " & sMessage), oMsg.LogInMainAccountFile)

               Else
                  If moOATSLog IsNot Nothing AndAlso oMsg.Msg.LogForOATS Then 'LogForOATS will tell us whether to log a message to OATS or not
                     moOATSLog.AddMsgToLog(oMsg.Account, CMessage.FormatMessage(CMessage.enuTCPDirection.enuSEND, Now, oMsg.UserID, oMsg.Account, msRemoteIPAddress, sMessage), False)
                  End If

                  moLog.AddMsgToLog(oMsg.Account, CMessage.FormatMessage(CMessage.enuTCPDirection.enuSEND, Now, oMsg.UserID, oMsg.Account, msRemoteIPAddress, sMessage), oMsg.LogInMainAccountFile)

               End If
            End If

         End If

      Loop While mbConnected AndAlso oMsg IsNot Nothing AndAlso Not moSocket Is Nothing AndAlso moSocket.Connected
   End Sub

   ''' <summary>
   ''' Reads whole messages while the socket reports data. Each message comes in two steps: a short
   ''' fixed prefix holding the header, then the exact remaining byte count taken from tag 9. The
   ''' frame is then decrypted if needed, checked and parsed, and any failure in these steps marks
   ''' the connection down.
   ''' </summary>
   Private Sub ReadFromSocket()
      Dim bDataAvailable As Boolean

      Dim abMessage() As Byte
      Dim nOffsetInMessage As Integer
      Dim nExpectedLength As Integer
      Dim nHeaderLength As Integer
      Dim nBytesRemaining As Integer
      Dim nChecksumCalculated As Integer
      Dim nAckCount As Integer
      Dim dNow As Date
      Dim dTCPTime As Date
      Dim nNumberRead As Integer
      Dim nIndex As Integer
      Dim oMsg As CMessage
      Dim sMessageType As String = ""
      Dim sMessageFIXString As String
      Dim sHeaderFIXString As String
      Dim nNumBytesToRead As Integer
      Dim nMessageLength As Integer
      Dim nChunkSize As Integer
      Dim nGrowBy As Integer

      Do
         'This is the EXPECTED behavior.  In the case that mbConnect = True but moSocket is nothing the queues just fill up until we recover the connection
         If moSocket Is Nothing Then Exit Do

         If Not moSocket.Connected Then Exit Sub
         If Not mbConnected Then Exit Sub

         oMsg = Nothing
         moSocketStreamLock.EnterReadLock()
         Try
            bDataAvailable = moSocket.DataAvailable

         Catch ex As Exception
            bDataAvailable = False

         Finally
            moSocketStreamLock.ExitReadLock()
         End Try

         If bDataAvailable Then
            moSocketStreamLock.EnterWriteLock()
            Try
               nAckCount = 0
               nOffsetInMessage = 0

               ' The prefix is 28 bytes, or 22 on Silverlight policy connections. ReDim creates
               ' one more element than this, and the prefix loop leaves that spare byte untouched.
               nNumBytesToRead = TIIf(mbPolicySilverlight, 22, 28)
               ReDim abMessage(nNumBytesToRead)

               dNow = Now
               ' Repeats partial reads until the prefix is complete. It waits 50 ms when nothing
               ' arrived and nothing is pending, and gives up after 60 seconds with no bytes.
               Do
                  nAckCount = moSocket.Read(abMessage, nOffsetInMessage, nNumBytesToRead - nOffsetInMessage)

                  'Account for the number of bytes read
                  nOffsetInMessage += nAckCount

                  'Check to see if we have broken applications
                  '------------------------------------------------------------------------
                  If nAckCount = 0 AndAlso nOffsetInMessage < nNumBytesToRead AndAlso Not moSocket.DataAvailable Then Thread.Sleep(50)

                  If nAckCount > 0 Then dNow = Now
               Loop While nOffsetInMessage < nNumBytesToRead AndAlso dNow.AddSeconds(60) > Now

               nNumberRead = nOffsetInMessage

               '------------------------------------------------------------------------------------------------------------------------------------------------------------------------
               'For SSL messages (8=SSL):
               '   Only keep the header up to and including the |58= tag
               '------------------------------------------------------------------------------------------------------------------------------------------------------------------------
               If abMessage(2) = &H53 AndAlso abMessage(3) = &H53 AndAlso abMessage(4) = &H4C AndAlso abMessage(0) = &H38 AndAlso abMessage(1) = &H3D Then

                  ' For an SSL frame, nNumberRead is cut to end just after the tag named above.
                  ' The header text given to DetermineMsgLength then holds only plain header
                  ' fields and none of the encrypted value.
                  For nIndex = 0 To nOffsetInMessage - 3
                     If (abMessage(nIndex) = 1 AndAlso abMessage(nIndex + 1) = &H35 AndAlso abMessage(nIndex + 2) = &H38 AndAlso abMessage(nIndex + 3) = &H3D) Then
                        nNumberRead = nIndex + 4
                        Exit For
                     End If
                  Next nIndex
               End If

               sMessageFIXString = BytesToString(abMessage, 0, nNumberRead)

               ' On Silverlight policy connections the prefix is taken as the entire request and
               ' becomes a logon message addressed to this connection.
               If mbPolicySilverlight Then
                  dTCPTime = Now
                  oMsg = New CMessageA_Logon(enuSendTo.enuConnection, ConnectionID, False, 0, sMessageFIXString)
                  oMsg.TCPTime = dTCPTime 'used for setting CMessage.GATEWAY_READY_TIME during login processing (happens when CMessageA.IsSilverlightRequest)
               Else
                  ' Remaining bytes are the body length, minus the body bytes already in the
                  ' prefix, plus 7 for the trailer. With header 8=FIX.4.2|9=65| (15 bytes) and a
                  ' 28-byte prefix, 65 - (28 - 15) + 7 = 59 remain, for an 87-byte frame.
                  DetermineMsgLength(sMessageFIXString, nExpectedLength, sMessageType, nHeaderLength)
                  nBytesRemaining = nExpectedLength - (nOffsetInMessage - nHeaderLength) + 7
                  nMessageLength = nBytesRemaining + nOffsetInMessage

                  dNow = Now
                  ' Reads in chunks of at most 8192 bytes. The buffer grows by at least its own
                  ' size or the chunk, but never past the full frame, so in the example it goes
                  ' from 29 straight to 87 bytes. The same 50 ms wait and 60-second idle limit
                  ' apply.
                  Do
                     nChunkSize = TIIf(nBytesRemaining > 8192, 8192, nBytesRemaining)

                     'The buffer grows with the data that actually arrives, up to the length given in the header
                     If nOffsetInMessage + nChunkSize > abMessage.Length Then
                        nGrowBy = Math.Max(abMessage.Length, nChunkSize)
                        ReDim Preserve abMessage(If(nMessageLength - abMessage.Length <= nGrowBy, nMessageLength, abMessage.Length + nGrowBy) - 1)
                     End If

                     nAckCount = moSocket.Read(abMessage, nOffsetInMessage, nChunkSize)

                     nOffsetInMessage += nAckCount
                     nBytesRemaining -= nAckCount

                     '------------------------------------------------------------------------
                     'Check to see if we have broken applications
                     '------------------------------------------------------------------------
                     If nAckCount = 0 AndAlso nBytesRemaining > 0 AndAlso Not moSocket.DataAvailable Then Thread.Sleep(50)

                     If nAckCount > 0 Then dNow = Now
                  Loop While nBytesRemaining > 0 AndAlso dNow.AddSeconds(60) > Now

                  'Set the read time for the message that was just pulled down stream
                  dTCPTime = Now

                  ' An SSL frame is decrypted whole, and the type and lengths are read again from
                  ' the start of the decrypted message, so sMessageType names the inner message.
                  If sMessageFIXString.StartsWith("8=SSL") Then
                     abMessage = DecryptData(abMessage)
                     sMessageFIXString = BytesToString(abMessage, 0, nNumBytesToRead)
                     DetermineMsgLength(sMessageFIXString, nExpectedLength, sMessageType, nHeaderLength)
                  End If

                  sMessageFIXString = BytesToString(abMessage, 0, abMessage.Length)
                  If mnTraceLevel = 4 AndAlso sMessageFIXString.Length > 0 AndAlso sMessageFIXString.Length < 2500 Then
                  End If

                  If mnTraceLevel = 4 AndAlso sMessageFIXString.Length >= 2500 Then
                  End If

                  ' The text must start with 8=FIX.<version> followed by 9=, compared exactly, and
                  ' must end with SOH 10=nnn SOH, where nnn is the checksum of every byte except
                  ' the last 7. Either failure throws, and the Catch below marks the connection
                  ' down.
                  sHeaderFIXString = "8=FIX." & FIXVERSION & Chr(1) & "9="

                  If StrComp(sMessageFIXString.Substring(0, sHeaderFIXString.Length), sHeaderFIXString, CompareMethod.Binary) <> 0 Then
                     Throw New Exception("Invalid Data Received; header incorrect: " & sMessageFIXString)
                  End If

                  nChecksumCalculated = CalculateCheckSum(abMessage, abMessage.Length - 7)

                  If Not sMessageFIXString.EndsWith(Chr(1) & "10=" & Format(nChecksumCalculated, "000") & Chr(1)) Then
                     Throw New Exception("Invalid Data Received; checksum incorrect: " & sMessageFIXString)
                  End If

                  'sMessageFIXString looks OK, continue
                  Try
                     ' A parse failure is only logged; oMsg stays Nothing and is still queued
                     ' below, which is how ReadMsg can hand back Nothing.
                     oMsg = GetMsgObj(sMessageType, sMessageFIXString, True, mbGXisIB)
                  Catch ex As Exception
                     If moLog IsNot Nothing Then moLog.AddMsgToLog(ex, sMessageFIXString, msConfigName, True, False)
                  End Try

                  If oMsg IsNot Nothing Then
                     oMsg.TCPTime = dTCPTime 'this is the message TCPTime when the message actually gets out of the queue and logged with this timestamp...
                     ' On multi-client listening connections the user comes from this connection
                     ' and the message is addressed back to it; otherwise the user comes from the
                     ' message itself.
                     If mnDoType = CFixServer.enuDoType.enuTCPListenMulti Then
                        oMsg.UserID = msGXTraderUserID
                        oMsg.SetSendTo(enuSendTo.enuConnection, msConnectionID)
                     Else
                        oMsg.UserID = oMsg.GXTraderUserID
                     End If

                     If moLog IsNot Nothing Then 'Log the message
                        moLog.AddMsgToLog(oMsg.Account, CMessage.FormatMessage(CMessage.enuTCPDirection.enuRCVD, oMsg.TCPTime, oMsg.UserID, oMsg.Account, msRemoteIPAddress, oMsg.Message), oMsg.LogInMainAccountFile, TypeOf oMsg Is CMessageA_Logon, oMsg.GXTraderUserID)
                     End If

                     'Log the message to the OATS log
                     If moOATSLog IsNot Nothing AndAlso oMsg.LogForOATS Then
                        moOATSLog.AddMsgToLog(oMsg.Account, CMessage.FormatMessage(CMessage.enuTCPDirection.enuRCVD, oMsg.TCPTime, oMsg.UserID, oMsg.Account, msRemoteIPAddress, oMsg.Message), False)
                     End If

                     If mnTraceLevel = 3 Then
                     End If
                  End If
               End If

            Catch ex As Exception
               If moLog IsNot Nothing Then moLog.AddMsgToLog(ex, "", msConfigName, Not (mnDoType = CFixServer.enuDoType.enuTCPListenMulti), False)
               mbConnected = False

               'Prevent a tight loop that would churn the CPU as connect style messages would not flow through the EnqueueToFix call above
               If mnDoType = CFixServer.enuDoType.enuTCPConnect Then Thread.Sleep(SOCKETEXCEPTIONSLEEPAMOUNT)

            Finally
               moSocketStreamLock.ExitWriteLock()
            End Try

            'Place the message on the queue that is read by the application
            moFromSocketLock.EnterWriteLock()
            Try
               moFromSocket.Enqueue(oMsg)
            Finally
               moFromSocketLock.ExitWriteLock()
            End Try
         End If

      Loop While mbConnected AndAlso bDataAvailable AndAlso Not moSocket Is Nothing AndAlso moSocket.Connected
   End Sub

   ''' <summary>
   ''' Splits the text on SOH and needs at least four pieces, which means at least three SOH
   ''' characters. Piece 1 must be 9=&lt;integer&gt; and piece 2 must be 35=&lt;type&gt;, or an
   ''' exception is thrown. nNumBytesIgnore is the length of the 8= and 9= fields with their SOHs:
   ''' for 8=FIX.4.2|9=65|35=D| it is 9 + 1 + 4 + 1 = 15.
   ''' </summary>
   Friend Shared Sub DetermineMsgLength(ByVal sData As String, ByRef nMsgLength As Integer, ByRef sMessageType As String, ByRef nNumBytesIgnore As Integer)
      'helper sub to break apart just the firstmost msg length from the data stream and calc bytes

      Dim sTokens() As String
      Dim sSubTokens() As String

      nMsgLength = 0
      sMessageType = ""
      nNumBytesIgnore = 0

      '  The code is VERY stable and EACH of these exceptions should never happen... but they could indicate a protocol level break in the next release
      sTokens = sData.Split(Chr(1))
      If sTokens.Length > 3 Then
         sSubTokens = sTokens(1).Split("="c)
         If sSubTokens.Length = 2 AndAlso sSubTokens(0) = "9" AndAlso Integer.TryParse(sSubTokens(1), nMsgLength) Then
         Else
            Throw New Exception("Invalid data read: MsgLength: " & sTokens(1))
         End If

         sSubTokens = sTokens(2).Split("="c)
         If sSubTokens.Length = 2 AndAlso sSubTokens(0) = "35" Then
            sMessageType = sSubTokens(1)
         Else
            Throw New Exception("Invalid data read: MsgType: " & sTokens(2))
         End If


         nNumBytesIgnore = sTokens(0).Length + 1 + sTokens(1).Length + 1
      Else
         Throw New Exception("Invalid data read: header: " & sData)
      End If

   End Sub

   ''' <summary>
   ''' Adds up the first nNumBytes bytes as integers and reduces the total modulo 256, the value of
   ''' mnAESKEYSIZE, giving a result from 0 to 255.
   ''' </summary>
   Private Function CalculateCheckSum(ByVal abData() As Byte, ByVal nNumBytes As Integer) As Integer
      Dim i As Integer

      For i = 0 To nNumBytes - 1
         CalculateCheckSum += abData(i)
      Next
      CalculateCheckSum = CalculateCheckSum Mod mnAESKEYSIZE
   End Function

   Friend Property RSAEncryptionMethod() As String
      Get
         Return msEncryptionMethod
      End Get
      Set(ByVal value As String)
         msEncryptionMethod = value
      End Set
   End Property

   Friend Property RSAPublicKey() As Byte()
      Get
         Return mabPublicKey
      End Get
      Set(ByVal value() As Byte)
         mabPublicKey = value
      End Set
   End Property

   ' Reset the SSL state to generate new symmetric keys if needed
   Private Sub InitializeSSL()
      ' Creates a new AES object with a freshly generated 256-bit key and IV. Any key sent earlier
      ' through GetSSLKey no longer matches it.
      moAES = New AesManaged()
      moAES.KeySize = mnAESKEYSIZE
      moAES.GenerateKey()
      moAES.GenerateIV()
   End Sub

   ''' <summary>
   ''' Clears the received key and the secure flag but keeps the AES key; Connect follows this call
   ''' with InitializeSSL to get a new key.
   ''' </summary>
   Friend Sub ResetSSL()
      mabPublicKey = Nothing
      mbSecureSSL = False
   End Sub

   Friend Property SecureSSL() As Boolean
      Get
         Return mbSecureSSL
      End Get
      Set(ByVal value As Boolean)
         mbSecureSSL = value
      End Set
   End Property

   ''' <summary>
   ''' Encrypts this connection's AES key with the RSA public key from RSAPublicKey, using OAEP
   ''' padding, and returns AES256: followed by Base64 text. The public key must already be set as a
   ''' CSP blob.
   ''' </summary>
   Friend Function GetSSLKey() As String
      Dim rsaCSP As RSACryptoServiceProvider = New RSACryptoServiceProvider()

      ' Import the public key
      rsaCSP.ImportCspBlob(mabPublicKey)

      ' Encrypt the symmetric key
      Dim encryptedSymmetricKey() As Byte = rsaCSP.Encrypt(moAES.Key, True)

      Return "AES" & mnAESKEYSIZE & ":" & Convert.ToBase64String(encryptedSymmetricKey)
   End Function

   ' Encrypt the data with our AES key (a new IV for every message) and wrap the results in an SSL header message.
   Private Function EncryptData(ByVal abData() As Byte) As Byte()
      ' Builds the frame 8=SSL256, 9=<length>, 35=C, 58=<Base64 IV>, 9757=<ciphertext>, then SOH
      ' 10=000 SOH. The length counts the inner header, the ciphertext and the SOH before 10=, so
      ' ReadFromSocket can size the read. The trailer checksum is fixed; the plaintext carries its
      ' own checksum, which is checked after decryption.
      Dim abResults() As Byte
      ' A new IV for each call, sent in clear in tag 58.
      moAES.GenerateIV()

      ' Encrypt...
      Using encryptedStream As New MemoryStream
         Using cryptoStream As New CryptoStream(encryptedStream, moAES.CreateEncryptor(), CryptoStreamMode.Write)
            cryptoStream.Write(abData, 0, abData.Length)
            cryptoStream.FlushFinalBlock()

            ' Compute the simulated FIX header
            Dim headerString As String = "35=C" _
                                         & Chr(1) & "58=" & Convert.ToBase64String(moAES.IV) _
                                         & Chr(1) & "9757="

            ' Insert the length
            headerString = "8=SSL" & mnAESKEYSIZE & Chr(1) & "9=" & (encryptedStream.Length + headerString.Length + 1) & Chr(1) & headerString

            ' Fixed trailer
            Dim checksumString As String = Chr(1) & "10=000" & Chr(1)

            ' Create the output
            Using stream As New MemoryStream
               ' The UTF8 byte counts equal the character counts here, because the header and
               ' trailer hold only ASCII digits, letters and Base64 text.
               stream.Write(Encoding.UTF8.GetBytes(headerString), 0, headerString.Length)
               stream.Write(encryptedStream.ToArray, 0, CInt(encryptedStream.Length))
               stream.Write(Encoding.UTF8.GetBytes(checksumString), 0, checksumString.Length)

               ' compute the output buffer
               abResults = stream.ToArray
            End Using
         End Using
      End Using

      Return abResults
   End Function

   ' Decrypt the data with our AES key
   Public Function DecryptData(ByVal abDataToDecrypt() As Byte) As Byte()
      ' Undoes EncryptData. It reads the Base64 IV after 58= within the first 65 bytes, installs
      ' it on the shared AES object, and decrypts from the byte after 9757= up to the final 8-byte
      ' SOH 10=000 SOH trailer. Adding 3 or 5 to a 1-based InStr position gives the 0-based index
      ' of the first value byte. Returns Nothing if an exception is caught and logged.
      Dim sError As String = ""

      Try
         ' Convert the IV to binary (easier than having to worry about endian issues)
         Dim sData As String = BytesToString(abDataToDecrypt, 0, 65)
         Dim nStartpos As Integer = InStr(sData, Chr(1) & "58=")
         nStartpos = nStartpos + 3
         Dim nEndpos As Integer = InStr(nStartpos, sData, Chr(1))
         Dim sValue As String = sData.Substring(nStartpos, nEndpos - nStartpos - 1)
         moAES.IV = Convert.FromBase64String(sValue)

         nStartpos = InStr(nEndpos, sData, Chr(1) & "9757=")
         nStartpos = nStartpos + 5

         ' Decrypt
         Using decryptedStream As New MemoryStream
            Using cryptoStream As New CryptoStream(decryptedStream, moAES.CreateDecryptor(), CryptoStreamMode.Write)
               cryptoStream.Write(abDataToDecrypt, nStartpos, abDataToDecrypt.Length - nStartpos - 8)
               cryptoStream.FlushFinalBlock()

               ' Compute the output buffer
               Return decryptedStream.ToArray
            End Using
         End Using

      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
      End Try
   End Function

   ''' <summary>
   ''' Used as the SendTo of logon messages built from Silverlight requests, and by ReadFromSocket
   ''' as the destination for multi-client listening connections.
   ''' </summary>
   Public ReadOnly Property ConnectionID() As String
      Get
         Dim sError As String = ""

         Try
            Return msConnectionID

         Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
         End Try
      End Get
   End Property

   ''' <summary>
   ''' Assigning a socket also caches its remote address strings, or empty strings when the value is
   ''' Nothing.
   ''' </summary>
   Public Property Socket() As CFixSocket
      Get
         Dim sError As String = ""

         Try
            Return moSocket

         Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
         End Try
      End Get

      Set(ByVal value As CFixSocket)
         moSocket = value
         msRemoteIPAddress = GetRemoteIPAddress()
         msRemoteIPAddressPure = GetRemoteIPAddressPure()
      End Set
   End Property
   ''' <summary>
   ''' Counts queued incoming messages, Nothing entries included; a True result means ReadMsg will
   ''' not find the queue empty.
   ''' </summary>
   Public ReadOnly Property DataAvailable() As Boolean
      Get
         Dim sError As String = ""

         Try
            moFromSocketLock.EnterReadLock()
            Try
               Return moFromSocket.Count > 0
            Finally
               moFromSocketLock.ExitReadLock()
            End Try

         Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
         End Try
      End Get
   End Property

   ''' <summary>
   ''' Cached when the socket is attached and written into every log line for this connection.
   ''' </summary>
   Public ReadOnly Property RemoteIPAddress() As String
      Get
         Dim sError As String = ""

         Try
            Return msRemoteIPAddress

         Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
         End Try
      End Get
   End Property

   Public ReadOnly Property RemoteIPAddressPure() As String
      Get
         Dim sError As String = ""

         Try
            Return msRemoteIPAddressPure

         Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
         End Try
      End Get
   End Property

   Private Function GetRemoteIPAddress() As String
      If moSocket IsNot Nothing Then Return moSocket.RemoteIPAddress
      Return ""
   End Function

   Private Function GetRemoteIPAddressPure() As String
      If moSocket IsNot Nothing Then Return moSocket.RemoteIPAddressPure
      Return ""
   End Function

   Public Property Connected() As Boolean
      Get
         Dim sError As String = ""

         Try
            Return mbConnected

         Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
         End Try
      End Get

      Set(ByVal value As Boolean)
         mbConnected = value
      End Set
   End Property

   Public Property LoggedIn() As Boolean
      Get
         Dim sError As String = ""

         Try
            Return mbLoggedIn

         Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
         End Try
      End Get

      Set(ByVal value As Boolean)
         mbLoggedIn = value
      End Set
   End Property


   Public Function IsDenialAttack() As Boolean
      Dim sError As String = ""
      Dim bIsDenialAttack As Boolean

      Try
         bIsDenialAttack = False

      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)

      End Try
      Return bIsDenialAttack
   End Function

   ''' <summary>
   ''' Starts a fresh history: slot 0 gets the current time and the other five a fixed early date.
   ''' </summary>
   Public Sub CleanDenialAttack()
      Dim sError As String = ""

      Try
         mdDateHundredMsg0 = Now
         mdDateHundredMsg1 = #1/1/1970#
         mdDateHundredMsg2 = #1/1/1970#
         mdDateHundredMsg3 = #1/1/1970#
         mdDateHundredMsg4 = #1/1/1970#
         mdDateHundredMsg5 = #1/1/1970#

      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)

      End Try
   End Sub

   ''' <summary>
   ''' Shifts the six timestamps down one slot, dropping the oldest, and stamps slot 0 with the
   ''' current time.
   ''' </summary>
   Public Sub UpdateDenialCount()
      Dim sError As String = ""

      Try
         mdDateHundredMsg5 = mdDateHundredMsg4
         mdDateHundredMsg4 = mdDateHundredMsg3
         mdDateHundredMsg3 = mdDateHundredMsg2
         mdDateHundredMsg2 = mdDateHundredMsg1
         mdDateHundredMsg1 = mdDateHundredMsg0
         mdDateHundredMsg0 = Now

      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)

      End Try
   End Sub


   ''' <summary>
   ''' SaveReadSeqNumbers writes this value to disk; neither the getter nor the setter takes a lock.
   ''' </summary>
   Public Property ReadSeqNumber() As Integer
      Get
         Dim sError As String = ""

         Try
            Return mnReadSeqNumber

         Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
         End Try
      End Get

      Set(ByVal value As Integer)
         mnReadSeqNumber = value
      End Set
   End Property

   ''' <summary>
   ''' The next number SendMsg will assign. Both accessors go through moSendSeqNumberLock, so the
   ''' default no-recursion policy rejects them on a thread that already holds that lock.
   ''' </summary>
   Public Property SendSeqNumber() As Integer
      Get
         Dim sError As String = ""

         Try
            moSendSeqNumberLock.EnterReadLock()
            Try
               Return mnSendSeqNumber
            Finally
               moSendSeqNumberLock.ExitReadLock()
            End Try

         Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
         End Try
      End Get
      Set(ByVal value As Integer)
         moSendSeqNumberLock.EnterWriteLock()
         Try
            mnSendSeqNumber = value
         Finally
            moSendSeqNumberLock.ExitWriteLock()
         End Try
      End Set
   End Property

   ''' <summary>
   ''' The time SendMsg last framed a message, read without a lock.
   ''' </summary>
   Public ReadOnly Property LastMsgSend() As Date
      Get
         Dim sError As String = ""

         Try
            Return mdLastMsgSend

         Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
         End Try
      End Get
   End Property

   Public ReadOnly Property LastMsgReceived() As Date
      Get
         Dim sError As String = ""

         Try
            Try
               moLastMsgReceivedLock.EnterReadLock()
               Return mdLastMsgReceived
            Finally
               moLastMsgReceivedLock.ExitReadLock()
            End Try

         Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
         End Try
      End Get
   End Property

   ''' <summary>
   ''' Becomes the UserID of every message received on a multi-client listening connection.
   ''' </summary>
   Public Property GXTraderUserID() As String
      Get
         Dim sError As String = ""

         Try
            Return msGXTraderUserID

         Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
         End Try
      End Get
      Set(ByVal value As String)
         msGXTraderUserID = value
      End Set
   End Property

   Public Property SkipSendingMessage() As Boolean
      Get
         Dim sError As String = ""

         Try
            Return mbSkipSendingMessage

         Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
         End Try
      End Get
      Set(ByVal value As Boolean)
         mbSkipSendingMessage = value
      End Set
   End Property

End Class
