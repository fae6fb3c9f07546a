' Implements the "Xe" order message, built like the Xd account update. The shared CreateMsg nests
' an order's serialized form under tag 9757 and adds the order's account number under tag 1, with
' each pair ended by Chr(1). ToString labels the message with the tag 9757 value. The behavior
' overrides are constants, and every member wraps its body in the same filtered catch that logs
' the error and falls back to the default value.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CMessageXe_Order
Inherits CMessage
    ''' <summary>
    ''' Order carried by this message and returned as is by the Order property.
    ''' </summary>
    Private moOrder As CGXTOrder
    Public Overrides ReadOnly Property MsgType() As String
        Get
            Dim ErrorString As String = String.Empty
            Try
                ' Type code that tells this class apart from the "Xd" account update.
                MsgType = "Xe"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ErrorString)
                ' The When clause lets FilterNativeException decide before unwinding, so only
                ' exceptions it accepts are logged here and the rest propagate. A caught exception
                ' leaves MsgType unassigned, so the getter yields Nothing.
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + ErrorString, False)
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property Name() As String
        Get
            Dim ErrorString As String = String.Empty
            Try
                Name = "Xe-Order"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ErrorString)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + ErrorString, False)
            End Try
        End Get
    End Property
    Public Overrides Function ToString() As String
        Dim ErrorString As String = String.Empty
        Try
            ' GetField("9757") returns the nested order text that CreateMsg placed under that tag,
            ' prefixed here with "OrderInfo: " before ToStringBase formats it.
            ToString = ToStringBase("OrderInfo: " + Me.GetField("9757"))
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ErrorString)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + ErrorString, False)
        End Try
    End Function

#Region "Behaviors"
    ''' <summary>
    ''' Each flag here is a constant False for every Xe message, so no field of the order can switch
    ''' these behaviors on.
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

    Public ReadOnly Property Order() As CGXTOrder
        Get
            Dim ErrorString As String = String.Empty
            Try
                Order = moOrder
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ErrorString)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + ErrorString, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Callable without an instance; it only formats the passed order and touches no message state.
    ''' </summary>
    Public Shared Function CreateMsg(ByVal oOrder As CGXTOrder, ByVal bRT As Boolean) As String
        Dim ErrorString As String = String.Empty
        Try
            ' The tag 1 value comes from the order's own AccountNumber, not from a separate
            ' account object. Example: if oOrder.CreateMsg(bRT, True) returns "O" and
            ' AccountNumber is "5", the result is "9757=O" & Chr(1) & "1=5" & Chr(1). If oOrder is
            ' Nothing and the filter catches the resulting exception, the function returns
            ' Nothing.
            CreateMsg = "9757=" + oOrder.CreateMsg(bRT, True) + Chr(1) + "1=" + oOrder.AccountNumber + Chr(1)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ErrorString)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + ErrorString, False)
        End Try
    End Function
End Class
