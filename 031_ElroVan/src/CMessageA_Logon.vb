' Builds and reads the "A" logon message of a tag=value protocol whose fields are separated by
' Chr(1). On the read side, properties return tags 141, 96 and 9754, and tag 9757 is split on
' semicolons into a version, product, capabilities, computer name and build version, or, when its
' second segment is GATEWAY, into a gateway reply of allow flag, address, port and text. On the
' write side, three shared CreateMsg overloads assemble message bodies, and the client logon
' overload hashes the password through GeneratePasswordHash. Most members wrap their work in one
' catch pattern that logs native exception details and then ends without a Return, so the caller
' gets the type's default (Nothing, False or 0).
Option Explicit On
Imports System.Security.Cryptography
Imports System.Text
Imports VelnoMex.modUtility
Imports ZenveLor.modOTError

Public Class CMessageA_Logon
    Inherits CMessage

    'CTCI Extensions
    'Token ID can be Base64 Encoded with RSA encryption, or plain base 64 encoded... see below.
    '   9753 => User ID
    '   9754 => Base64 encoded password hash, RSA encrypted when a public key is given

    Public ReadOnly Overrides Property MsgType() As String
        Get
            ' sNativeInfo is passed to FilterNativeException inside the When filter and is then
            ' added to the logged text; the catch runs only when that filter returns True,
            ' otherwise the exception propagates.
            Dim sNativeInfo As String = String.Empty
            Try
                Return "A"
            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                LogError(ex, Err.Number, Err.Description,
                         ex.StackTrace & vbNewLine & vbNewLine &
                         "NATIVE EXCEPTION INFO/STACK:" & vbNewLine &
                         sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return "A-Logon"
            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                LogError(ex, Err.Number, Err.Description,
                         ex.StackTrace & vbNewLine & vbNewLine &
                         "NATIVE EXCEPTION INFO/STACK:" & vbNewLine &
                         sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Per-message-type settings overridden from CMessage: this type reports False for resend
    ''' storage and for reprocessing possible duplicates, True for logging in the main account file,
    ''' and False for OATS logging.
    ''' </summary>
    Public ReadOnly Overrides Property StoreForResend() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return False
            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                LogError(ex, Err.Number, Err.Description,
                         ex.StackTrace & vbNewLine & vbNewLine &
                         "NATIVE EXCEPTION INFO/STACK:" & vbNewLine &
                         sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Overrides Property ReProcessPossibleDupes() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return False
            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                LogError(ex, Err.Number, Err.Description,
                         ex.StackTrace & vbNewLine & vbNewLine &
                         "NATIVE EXCEPTION INFO/STACK:" & vbNewLine &
                         sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property LogInMainAccountFile() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return True
            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                LogError(ex, Err.Number, Err.Description,
                         ex.StackTrace & vbNewLine & vbNewLine &
                         "NATIVE EXCEPTION INFO/STACK:" & vbNewLine &
                         sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property LogForOATS() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return False
            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                LogError(ex, Err.Number, Err.Description,
                         ex.StackTrace & vbNewLine & vbNewLine &
                         "NATIVE EXCEPTION INFO/STACK:" & vbNewLine &
                         sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Function ToString() As String
        Dim sNativeInfo As String = String.Empty
        Try
            ' For a body with 108=30 and 141=Y this passes "Heartbeat sec: 30, ResetSeqNr: Y" to
            ' ToStringBase.
            Return ToStringBase("Heartbeat sec: " & GetField("108") & ", ResetSeqNr: " & GetField("141"))
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace & vbNewLine & vbNewLine &
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine &
                     sNativeInfo, False)
        End Try
    End Function

    Friend Const MINHASHLENGTH As Integer = 60 'Can be up to 60 due to SHA512

    Public ReadOnly Property ResetSeqNumbers() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Only an exact "Y" counts, so "N", a lowercase "y" or a value GetField returns
                ' for a missing tag all give False.
                Return GetField("141") = "Y"
            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                LogError(ex, Err.Number, Err.Description,
                         ex.StackTrace & vbNewLine & vbNewLine &
                         "NATIVE EXCEPTION INFO/STACK:" & vbNewLine &
                         sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Tag 96 holds the password exactly as the public client CreateMsg wrote it, next to its
    ''' length in tag 95.
    ''' </summary>
    Public ReadOnly Property FixPassword() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return GetField("96")
            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                LogError(ex, Err.Number, Err.Description,
                         ex.StackTrace & vbNewLine & vbNewLine &
                         "NATIVE EXCEPTION INFO/STACK:" & vbNewLine &
                         sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns tag 9754 unchanged, so the value may still carry the "RSA:" prefix that
    ''' GeneratePasswordHash adds when a public key was used.
    ''' </summary>
    Public ReadOnly Property GXTraderPasswordHash() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return GetField("9754")
            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                LogError(ex, Err.Number, Err.Description,
                         ex.StackTrace & vbNewLine & vbNewLine &
                         "NATIVE EXCEPTION INFO/STACK:" & vbNewLine &
                         sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Function FixVersion() As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            ' The "0" default makes a message without tag 9757, such as one from the
            ' three-argument CreateMsg, report version 0; for "4;Desk;x;PC1;12" the first segment
            ' gives 4, and a non-numeric first segment makes CInt throw.
            Dim szList As String = GetField("9757", "0")
            Dim arStrings() As String = szList.Split(CChar(";"))
            Return CInt(arStrings(0))
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace & vbNewLine & vbNewLine &
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine &
                     sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Product, Capabilities, ComputerName and BuildVersion each re-split tag 9757 and return
    ''' segment 1, 2, 3 or 4, or "" when too few segments exist; a missing tag splits into one empty
    ''' segment, so all four give "". For "4;Desk;x;PC1;12" they give "Desk", "x", "PC1" and "12".
    ''' </summary>
    Friend Function Product() As String
        Dim szList As String = GetField("9757", "")
        Dim arStrings() As String = szList.Split(CChar(";"))
        If arStrings.Length >= 2 Then
            Return arStrings(1)
        Else
            Return ""
        End If
    End Function

    Friend Function Capabilities() As String
        Dim szList As String = GetField("9757", "")
        Dim arStrings() As String = szList.Split(CChar(";"))
        If arStrings.Length >= 3 Then
            Return arStrings(2)
        Else
            Return ""
        End If
    End Function

    Friend Function ComputerName() As String
        Dim szList As String = GetField("9757", "")
        Dim arStrings() As String = szList.Split(CChar(";"))
        If arStrings.Length >= 4 Then
            Return arStrings(3)
        Else
            Return ""
        End If
    End Function

    Friend Function BuildVersion() As String
        Dim szList As String = GetField("9757", "")
        Dim arStrings() As String = szList.Split(CChar(";"))
        If arStrings.Length >= 5 Then
            Return arStrings(4)
        Else
            Return ""
        End If
    End Function


    ''' <summary>
    ''' A client logon from the public CreateMsg always has exactly five segments because semicolons
    ''' are stripped from its text parts, so it can never pass the six-segment test even if its
    ''' product is "GATEWAY"; the gateway builder writes six.
    ''' </summary>
    Public Function IsGateway() As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim szList As String = GetField("9757", "0")
            Dim arStrings() As String = szList.Split(CChar(";"))
            Return arStrings.Length >= 6 AndAlso arStrings(1) = "GATEWAY"
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace & vbNewLine & vbNewLine &
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine &
                     sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Each gateway accessor splits tag 9757 itself and calls IsGateway, which splits it again; for
    ''' a non-gateway message it returns the type's default without touching the segments.
    ''' </summary>
    Public Function GateWayResponse_Available() As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim szList As String = GetField("9757", "0")
            Dim arStrings() As String = szList.Split(CChar(";"))
            If IsGateway() Then
                ' The gateway builder writes the flag by concatenating a Boolean, which yields
                ' "True" or "False", and CBool reads that text back.
                Return CBool(arStrings(2))
            Else
                Return False
            End If
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace & vbNewLine & vbNewLine &
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine &
                     sNativeInfo, False)
        End Try
    End Function

    Public Function GateWayResponse_IPAddress() As String
        Dim sNativeInfo As String = String.Empty
        Try
            Dim szList As String = GetField("9757", "0")
            Dim arStrings() As String = szList.Split(CChar(";"))
            If IsGateway() Then
                Return arStrings(3)
            Else
                Return ""
            End If
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace & vbNewLine & vbNewLine &
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine &
                     sNativeInfo, False)
        End Try
    End Function

    Public Function GateWayResponse_Port() As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            Dim szList As String = GetField("9757", "0")
            Dim arStrings() As String = szList.Split(CChar(";"))
            If IsGateway() Then
                ' Segment 4 carries the port as digits, so CInt gives, for example, 9000 from
                ' "9000".
                Return CInt(arStrings(4))
            Else
                Return 0
            End If
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace & vbNewLine & vbNewLine &
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine &
                     sNativeInfo, False)
        End Try
    End Function

    Public Function GateWayResponse_Msg() As String
        Dim sNativeInfo As String = String.Empty
        Try
            Dim szList As String = GetField("9757", "0")
            Dim arStrings() As String = szList.Split(CChar(";"))
            If IsGateway() Then
                ' The gateway builder turns semicolons in the message into commas, so segment 5
                ' holds the whole text and no later segments exist.
                Return arStrings(5)
            Else
                Return ""
            End If
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace & vbNewLine & vbNewLine &
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine &
                     sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds the client logon body: the identity block (tags 9753, 9754 and 9757 with version 4)
    ''' is included only when sUserID is non-empty, followed by heartbeat, reset flag, 98=0, FIX
    ''' password length and password, 9142=Y and 9143=N. Because TIIf is called as a method, its
    ''' arguments are evaluated first, so the hash and the Replace calls on sProduct and
    ''' sComputerName run even when sUserID is empty, and those two must not be Nothing;
    ''' sCapabilities may be Nothing. Semicolons are removed from the text parts so tag 9757 keeps
    ''' exactly five segments.
    ''' </summary>
    Public Shared Function CreateMsg(sFIXPassword As String, sUserID As String, sPassword As String, bResetSequenceNumbers As Boolean, nHeartbeatInterval As Integer, sProduct As String, sCapabilities As String, sComputerName As String, nBuildVersion As Integer, abPublicKey As Byte()) As String
        Dim sNativeInfo As String = String.Empty
        Try
            Return TIIf(sUserID IsNot Nothing AndAlso sUserID.Length > 0,
                        "9753=" & sUserID & Chr(1) &
                        "9754=" & GeneratePasswordHash(sPassword, abPublicKey) & Chr(1) &
                        "9757=" & 4 &
                        ";" & sProduct.Replace(";", "") &
                        ";" & If(sCapabilities, "").Replace(";", "") &
                        ";" & sComputerName.Replace(";", "") &
                        ";" & nBuildVersion &
                        Chr(1), "") &
                   "108=" & CStr(nHeartbeatInterval) &
                   Chr(1) &
                   "141=" & TIIf(bResetSequenceNumbers, "Y", "N") &
                   Chr(1) &
                   "98=0" &
                   Chr(1) &
                   "95=" & CStr(sFIXPassword.Length) &
                   Chr(1) &
                   "96=" & sFIXPassword &
                   Chr(1) &
                   "9142=Y" &
                   Chr(1) &
                   "9143=N" &
                   Chr(1)
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace & vbNewLine & vbNewLine &
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine &
                     sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds the gateway reply form of tag 9757 as version 4, "GATEWAY", the flag as "True" or
    ''' "False", address, port and message, replacing semicolons in sMsg with commas so the reply
    ''' always splits into six segments.
    ''' </summary>
    Private Shared Function CreateMsg(bAllowConnections As Boolean, sIPAddress As String, nPort As Integer, sMsg As String) As String
        Return "9757=" & 4 &
               ";GATEWAY;" & bAllowConnections &
               ";" & sIPAddress &
               ";" & nPort &
               ";" & sMsg.Replace(";"c, ","c) &
               Chr(1)
    End Function

    ''' <summary>
    ''' Builds a minimal body with user ID, heartbeat, reset flag and 98=0, with no password tags
    ''' and no tag 9757, so a parsed copy reports FixVersion 0 and IsGateway False.
    ''' </summary>
    Public Shared Function CreateMsg(bResetSequenceNumbers As Boolean, nHeartbeatInterval As Integer, sWELRITECUserID As String) As String
        Dim sNativeInfo As String = String.Empty
        Try
            Return "9753=" & sWELRITECUserID &
                   Chr(1) &
                   "108=" & CStr(nHeartbeatInterval) &
                   Chr(1) &
                   "141=" & TIIf(bResetSequenceNumbers, "Y", "N") &
                   Chr(1) &
                   "98=0" &
                   Chr(1)
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace & vbNewLine & vbNewLine &
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine &
                     sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Turns a password into the tag 9754 value: UTF-16 bytes are hashed with SHA512, and the
    ''' 64-byte digest is either RSA-encrypted with the given public key and prefixed "RSA:" or sent
    ''' as is, then base64 encoded.
    ''' </summary>
    Friend Shared Function GeneratePasswordHash(sPassword As String, abPublicKey As Byte()) As String
        '9754 = base64 encoded SHA512 hash of the password, RSA encrypted first when a public key is given (prefixed "RSA:")

        Dim unicodeEncoding As New UnicodeEncoding()
        Dim bytes As Byte()

        ' A Nothing password returns Nothing, which concatenates as an empty string, so CreateMsg
        ' then writes an empty 9754 value.
        If sPassword Is Nothing Then
            Return Nothing
        Else
            'Get bytes from password
            bytes = unicodeEncoding.GetBytes(sPassword)

            'Create a hash of the password using SHA512
            Dim sha512 As New SHA512Managed()
            ' SHA512 always yields 64 bytes, which base64 encodes to 88 characters when no key is
            ' given.
            Dim hash As Byte() = sha512.ComputeHash(bytes)

            Dim encrypted As Byte()
            If abPublicKey IsNot Nothing AndAlso abPublicKey.Length > 0 Then
                Using rsa As New RSACryptoServiceProvider
                ' ImportCspBlob expects a CryptoAPI public key blob; a byte array in another
                ' format makes the import throw.
                rsa.ImportCspBlob(abPublicKey)
                ' Passing True selects OAEP padding, which is randomised, so the same password
                ' encrypts to a different string on each call and the result's length follows the
                ' key size.
                encrypted = rsa.Encrypt(hash, True)
                End Using
            Else
                encrypted = hash
            End If

            ' The key test is repeated here so the "RSA:" prefix appears exactly when the
            ' encrypted branch above was taken.
            Return TIIf(abPublicKey IsNot Nothing AndAlso abPublicKey.Length > 0, "RSA:", "") &
                   Convert.ToBase64String(encrypted)
        End If
    End Function

End Class
