' Implements the "Xd" account-update message on top of CMessage. The shared CreateMsg builds
' outgoing text from an account: the account's own serialized form goes under tag 9757 and its
' account number under tag 1, and each pair ends with Chr(1). ToString reads tag 9757 back through
' GetField to label the message. Every member uses the same filtered catch-and-log block, so when
' a filtered exception is caught the member returns its type's default value instead of throwing.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CMessageXd_AccountUpdate
Inherits CMessage
    ''' <summary>
    ''' Account instance held by this message and handed out unchanged by AccountObject.
    ''' </summary>
    Private moAccount As CGXTAccount
    ''' <summary>
    ''' Fixed type code for this class; CMessageXe_Order puts "Xe" in the same slot.
    ''' </summary>
    Public Overrides ReadOnly Property MsgType() As String
        Get
            Dim ErrorString As String = String.Empty
            Try
                MsgType = "Xd"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ErrorString)
                ' Reached only when FilterNativeException returns True, and that filter runs
                ' before the stack unwinds; any exception it rejects passes to the caller. After
                ' logging, the getter returns Nothing because MsgType was never assigned.
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + ErrorString, False)
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property Name() As String
        Get
            Dim ErrorString As String = String.Empty
            Try
                Name = "Xd-AccountUpdate"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ErrorString)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + ErrorString, False)
            End Try
        End Get
    End Property
    Public Overrides Function ToString() As String
        Dim ErrorString As String = String.Empty
        Try
            ' Shows only the tag 9757 value, which holds the embedded account text, not the whole
            ' message. The labelled string then goes to the base ToStringBase.
            ToString = ToStringBase("AccountUpdate: " + Me.GetField("9757"))
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ErrorString)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + ErrorString, False)
        End Try
    End Function

#Region "Behaviors"
    ''' <summary>
    ''' All four flags in this region are the constant False, whatever the message content. Changing
    ''' one changes it for every Xd message.
    ''' </summary>
    Public Overrides ReadOnly Property StoreForResend() As Boolean
        Get
            Dim ErrorString As String = String.Empty
            Try
                StoreForResend = False
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ErrorString)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + ErrorString, False)
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property ReProcessPossibleDupes() As Boolean
        Get
            Dim ErrorString As String = String.Empty
            Try
                ReProcessPossibleDupes = False
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ErrorString)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + ErrorString, False)
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property LogInMainAccountFile() As Boolean
        Get
            Dim ErrorString As String = String.Empty
            Try
                LogInMainAccountFile = False
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ErrorString)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + ErrorString, False)
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property LogForOATS() As Boolean
        Get
            Dim ErrorString As String = String.Empty
            Try
                LogForOATS = False
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ErrorString)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + ErrorString, False)
            End Try
        End Get
    End Property
#End Region

    Public ReadOnly Property AccountObject() As CGXTAccount
        Get
            Dim ErrorString As String = String.Empty
            Try
                AccountObject = moAccount
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ErrorString)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + ErrorString, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Shared, so callers can build the message text without a message instance.
    ''' </summary>
    Public Shared Function CreateMsg(ByVal oAccount As CGXTAccount, ByVal bRT As Boolean) As String
        Dim ErrorString As String = String.Empty
        Try
            ' Builds two tag=value pairs, each ended by Chr(1). Example: if oAccount.CreateMsg
            ' returns "A" and AccountNumber is "77", the result is "9757=A" & Chr(1) & "1=77" &
            ' Chr(1). bRT is passed through, with True as the second argument. A Nothing oAccount
            ' raises NullReferenceException, and if the filter catches it the function returns
            ' Nothing.
            CreateMsg = "9757=" + oAccount.CreateMsg(bRT, True) + Chr(1) + "1=" + oAccount.AccountNumber + Chr(1)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ErrorString)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + ErrorString, False)
        End Try
    End Function
End Class
