' Models an order-cancel-reject message of type "9": it reads tagged fields through the inherited
' GetField and builds outbound field text with the shared CreateMsg. Every member runs its body
' inside a Try whose Catch filter passes the exception pointers to FilterNativeException, which
' fills sNativeInfo. Only exceptions the filter accepts are caught; LogError then records the
' managed and native stack text, and the member returns its type's default value. Fixed overrides
' answer True for resend storage, possible-dupe reprocessing, main account file logging and OATS
' logging. UniquePossibleDupeKey joins the parsed account, order IDs, status and reject type into
' one string.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError

Public Class CMessage9_OrderCancelReject
    Inherits CMessage

    Public Overrides ReadOnly Property MsgType() As String
        Get
            ' Filled by FilterNativeException while the Catch filter runs, so it already holds the
            ' native details when LogError is called.
            Dim sNativeInfo As String = String.Empty
            Try

                MsgType = "9"

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, _
                            ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                Name = "9-OrderCancelReject"

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, _
                            ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Prefers tag 1 and falls back to the part of tag 37 before its first period.
    ''' </summary>
    Public Overrides Function Account() As String

        Dim sNativeInfo As String = String.Empty
        Try
            ' The "" default turns a missing tag 1 into an empty string, so the Length test also
            ' covers a missing tag.
            Dim sAcct As String = GetField("1", "").Trim()
            If sAcct.Length = 0 Then
                'Official June 2014 order trade server outbound order-cancel-reject messages do not contain the account number in
                'tag 1, but they DO contain it in the front of tag 37!
                sAcct = GetField("37", "")

                ' InStr is 1-based, so nPeriod - 1 is the count of characters before the period:
                ' for "AC55.1234", InStr gives 5 and Substring(0, 4) yields "AC55". Without a
                ' period the whole tag 37 value is kept.
                Dim nPeriod As Integer = InStr(sAcct, ".")
                If nPeriod > 0 Then
                    sAcct = sAcct.Substring(0, nPeriod - 1)
                End If
            End If

            Account = sAcct

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds only the body fields, in a fixed order, with tag 102 always 2 and tag 434 set from
    ''' nResponseTo. The result has no message-type tag.
    ''' </summary>
    Public Shared Function CreateMsg(ByVal sAccount As String, ByVal sOrderID As String, ByVal sOrderIDNEXA As String, ByVal sSymbol As String, ByVal sRejectionMsg As String, ByVal nResponseTo As Integer) As String

        Dim sNativeInfo As String = String.Empty
        Try
            ' Each field is written as tag=value followed by this SOH delimiter, including the
            ' last one. Values are not escaped, so a SOH inside an argument would split a field.
            Const Mln As String = ChrW(1)

            ' For example, CreateMsg("A1", "C7", "A1.99", "XYZ", "Late", 1) gives 1=A1, 11=C7,
            ' 37=A1.99, 55=XYZ, 58=Late, 102=2 and 434=1, each followed by SOH.
            CreateMsg = "1=" & sAccount & Mln & "11=" & sOrderID & Mln & "37=" & sOrderIDNEXA & Mln & "55=" & sSymbol & Mln & "58=" & sRejectionMsg & Mln & _
                                    "102=2" & Mln & "434=" & nResponseTo & Mln

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides ReadOnly Property StoreForResend() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                StoreForResend = True

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, _
                            ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property ReProcessPossibleDupes() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                ReProcessPossibleDupes = True

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, _
                            ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Function UniquePossibleDupeKey() As String

        Dim sNativeInfo As String = String.Empty
        Try
            ' Calls Account() rather than reading tag 1 directly, so the key contains the tag 37
            ' prefix when tag 1 is empty. OrderStatus goes into the key as its single character,
            ' and RejectType as a decimal number.
            UniquePossibleDupeKey = MsgType & "-" & Account() & "-" & OrderIDClient & "-" & OrderIDNEXA & "-" & _
                OrderIDToCancel & "-" & CStr(OrderStatus) & "-" & CStr(RejectType)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides ReadOnly Property LogInMainAccountFile() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                LogInMainAccountFile = True

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, _
                            ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property LogForOATS() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                LogForOATS = True

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, _
                            ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    Public Overrides Function ToString() As String

        Dim sNativeInfo As String = String.Empty
        Try
            ' Passes the tag 58 text to ToStringBase as the detail line.
            ToString = ToStringBase("Details: " & GetField("58"))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Function ToStringFixViewer(ByVal bVerbose As Boolean) As String

        Dim sNativeInfo As String = String.Empty
        Try
            ' Turns the tag 39 status character back into a string and has
            ' CMessage8_ExecutionReport.OrderStatusFromFieldCode map it to readable text. The
            ' order ID shown is the raw tag 37 value.
            ToStringFixViewer = ToStringBase("MELVOTROOrderIDToCancel: " & OrderIDNEXA & vbCrLf & "OrderStatus: " & _
                CMessage8_ExecutionReport.OrderStatusFromFieldCode(CStr(OrderStatus)) & "; Details: " & GetField("58"))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function


    ''' <summary>
    ''' Used by both UniquePossibleDupeKey and ToStringFixViewer.
    ''' </summary>
    Public ReadOnly Property OrderStatus() As Char
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                ' CChar keeps only the first character of the tag 39 value.
                OrderStatus = CChar(GetField("39"))

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, _
                            ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property Details() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                Details = GetField("58")

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, _
                            ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property



    Public ReadOnly Property RejectType() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                ' The "0" default makes a missing tag 434 read as 0. A non-numeric value makes
                ' CInt throw, and that exception goes through the same filter.
                RejectType = CInt(GetField("434", "0"))

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, _
                            ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    Public ReadOnly Property OrderIDClient() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                OrderIDClient = GetField("11")

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, _
                            ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Returns the raw tag 37, which can still contain the account prefix that Account extracts.
    ''' </summary>
    Public ReadOnly Property OrderIDNEXA() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                OrderIDNEXA = GetField("37")

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, _
                            ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    Public ReadOnly Property OrderIDToCancel() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                ' Tag 41 is read as is. Of the two, only OrderIDToCancel is part of the dupe key,
                ' while ToStringFixViewer shows OrderIDNEXA under its cancel label.
                OrderIDToCancel = GetField("41")

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, _
                            ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


End Class
