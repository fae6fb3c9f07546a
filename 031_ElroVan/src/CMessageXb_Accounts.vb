' Models the message with type code "Xb", whose field 9757 carries one text line per account. The
' shared CreateMsg builds that field from a dictionary of CGXTAccount objects: each account
' renders itself, and the results are joined with CRLF. ToString reads the same field back,
' labelled, for display. The type code, the name and four Boolean switches are fixed CMessage
' overrides, all switches False, and Accounts hands out the private mcolAccounts dictionary. Every
' member logs exceptions accepted by ZenveLor.modOTError.FilterNativeException and then returns
' its type's default.
Imports System.Text

''' <summary>
''' Only CreateMsg is Shared; it needs no instance and reads no instance state.
''' </summary>
Public Class CMessageXb_Accounts
    Inherits CMessage

    ''' <summary>
    ''' This is the backing store for Accounts. Entries are keyed by string and hold CGXTAccount
    ''' objects.
    ''' </summary>
    Private mcolAccounts As Dictionary(Of String, CGXTAccount)

#Region "CMessage Method Implementation"
    Public Overrides ReadOnly Property MsgType() As String
        Get
            Dim ISZ_NATIVE_EXCEPTION_STACK As String = String.Empty
            Try

                Return "Xb"

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ISZ_NATIVE_EXCEPTION_STACK)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                    & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ISZ_NATIVE_EXCEPTION_STACK, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Dim ISZ_NATIVE_EXCEPTION_STACK As String = String.Empty
            Try

                Return "Xb-Accounts"

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ISZ_NATIVE_EXCEPTION_STACK)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                    & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ISZ_NATIVE_EXCEPTION_STACK, False)
            End Try
        End Get
    End Property

    Public Overrides Function ToString() As String
        Dim ISZ_NATIVE_EXCEPTION_STACK As String = String.Empty
        Try

            ' When the field was built by CreateMsg with more than one account, the text holds
            ' CRLF breaks, so the printed form spans several lines after the "AccountsInfo: "
            ' label.
            Return ToStringBase("AccountsInfo: " & GetField("9757"))

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ISZ_NATIVE_EXCEPTION_STACK)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ISZ_NATIVE_EXCEPTION_STACK, False)
        End Try
    End Function

    ''' <summary>
    ''' This is fixed at False, like the other three switches in this region.
    ''' </summary>
    Public Overrides ReadOnly Property StoreForResend() As Boolean
        Get
            Dim ISZ_NATIVE_EXCEPTION_STACK As String = String.Empty
            Try

                Return False

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ISZ_NATIVE_EXCEPTION_STACK)
                ' If the filter accepts the exception, it is logged and the getter falls through
                ' to End Get, yielding False.
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                    & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ISZ_NATIVE_EXCEPTION_STACK, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property ReProcessPossibleDupes() As Boolean
        Get
            Dim ISZ_NATIVE_EXCEPTION_STACK As String = String.Empty
            Try

                Return False

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ISZ_NATIVE_EXCEPTION_STACK)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                    & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ISZ_NATIVE_EXCEPTION_STACK, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property LogInMainAccountFile() As Boolean
        Get
            Dim ISZ_NATIVE_EXCEPTION_STACK As String = String.Empty
            Try

                Return False

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ISZ_NATIVE_EXCEPTION_STACK)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                    & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ISZ_NATIVE_EXCEPTION_STACK, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property LogForOATS() As Boolean
        Get
            Dim ISZ_NATIVE_EXCEPTION_STACK As String = String.Empty
            Try

                Return False

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ISZ_NATIVE_EXCEPTION_STACK)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                    & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ISZ_NATIVE_EXCEPTION_STACK, False)
            End Try
        End Get
    End Property
#End Region

    Public ReadOnly Property Accounts() As Dictionary(Of String, CGXTAccount)
        Get
            Dim ISZ_NATIVE_EXCEPTION_STACK As String = String.Empty
            Try
                ' The field's own reference is returned, so changes a caller makes to the
                ' dictionary show in every later read.
                Return mcolAccounts
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ISZ_NATIVE_EXCEPTION_STACK)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                    & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ISZ_NATIVE_EXCEPTION_STACK, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds the complete field 9757 text, including its tag and the trailing Chr(1), ready to sit
    ''' beside other tag=value pairs. For example, two accounts rendering as P and Q give "9757=P",
    ''' CRLF, "Q", Chr(1). An empty dictionary gives "9757=" followed directly by Chr(1).
    ''' </summary>
    Public Shared Function CreateMsg(ByVal colAccounts As Dictionary(Of String, CGXTAccount)) As String
        Dim ISZ_NATIVE_EXCEPTION_STACK As String = String.Empty
        Dim sAccounts As System.Text.StringBuilder
        Dim oAccount As CGXTAccount
        Try
            sAccounts = New System.Text.StringBuilder

            ' Lines follow the dictionary's enumeration order of Values; no sorting by key is
            ' applied.
            For Each oAccount In colAccounts.Values
                ' The separator goes only between entries, so no CRLF leads or trails. Because the
                ' test uses the builder's length, accounts rendering as empty text at the start
                ' add no CRLF before the first non-empty one.
                If sAccounts.Length > 0 Then
                    sAccounts.Append(vbCrLf)
                End If
                ' Each account passes its own AllowRTQuotes setting as the first argument and True
                ' as the second, so that choice is made per account, not per message.
                sAccounts.Append(oAccount.CreateMsg(oAccount.AllowRTQuotes, True))
            Next

            Return "9757=" & sAccounts.ToString & Chr(1)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ISZ_NATIVE_EXCEPTION_STACK)
            ' After logging, the function returns Nothing, so no partial message text reaches the
            ' caller.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ISZ_NATIVE_EXCEPTION_STACK, False)
        End Try
    End Function

End Class
