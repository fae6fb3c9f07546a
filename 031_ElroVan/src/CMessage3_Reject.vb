''' <summary>
''' Represents the reject message, type "3". Its constant properties report True for storing for
''' resend, reprocessing possible duplicates, logging in the main account file and logging for OATS.
''' Details and RejectReason read fields 58 and 380 through the inherited GetField.
''' UniquePossibleDupeKey joins them with MsgType and the inherited Account into one string,
''' ToString passes field 58 to ToStringBase, and the shared CreateMsg builds the same two fields
''' from raw values. Every member wraps its body in the same filtered catch, which logs the
''' exception together with native exception details.
''' </summary>
Public Class CMessage3_Reject
    Inherits ElroVan.CMessage

    Public Overrides ReadOnly Property MsgType() As String
        Get
            Dim sNativeInfo As String = String.Empty
            ' The When filter runs FilterNativeException before the stack unwinds, so
            ' GetExceptionPointers still describes the failing point. The exception is caught and
            ' logged only if the filter returns True; otherwise it propagates to the caller.
            ' sNativeInfo is declared before Try so the filter can reach it, and the log appends
            ' it after the native marker. After a logged catch the getter falls off its end and
            ' returns Nothing.
            Try
                Return "3"
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property Name() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return "3-Reject"
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property StoreForResend() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Reject reports True here, while the SequenceReset and Logout classes in this
                ' document report False.
                Return True
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property ReProcessPossibleDupes() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' True here goes with the override of UniquePossibleDupeKey below, which builds
                ' the key for this type from its own fields.
                Return True
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Function UniquePossibleDupeKey() As String
        Dim sNativeInfo As String = String.Empty
        Try
            ' RejectReason is converted to Integer and back to text, so leading zeros vanish. For
            ' example, account "ABC", field 380 "05" and field 58 "bad tag" give "3-ABC-5-bad
            ' tag". If the filter catches a failure, the key is Nothing.
            Return MsgType & "-" & Account() & "-" & RejectReason() & "-" & Details
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides ReadOnly Property LogInMainAccountFile() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return True
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property LogForOATS() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return True
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Function ToString() As String
        Dim sNativeInfo As String = String.Empty
        Try
            ' This reads field 58 directly rather than through Details, with the same result. Only
            ' the detail text is passed, so ToStringBase decides the rest of the layout.
            Return ToStringBase("Details: " & GetField("58"))
        Catch emError As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(emError, Err.Number, Err.Description, emError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public ReadOnly Property Details() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return GetField("58")
            Catch emError As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(emError, Err.Number, Err.Description, emError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property RejectReason() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Unlike Details, GetField here receives "0" as a second argument before CInt
                ' converts the text. CInt("12") gives 12, and CInt("2.5") gives 2 because it
                ' rounds to even. Non-numeric text makes CInt throw; if the filter catches that,
                ' the getter returns 0.
                Return CInt(GetField("380", "0"))
            Catch emError As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(emError, Err.Number, Err.Description, emError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Shared Function CreateMsg(ByVal sRejectDetails As String, ByVal nRejectReason As Integer) As String
        Dim sNativeInfo As String = String.Empty
        Try
            ' Only the two body fields come out, each as tag=value ended by Chr(1). For example,
            ' CreateMsg("bad", 5) gives "58=bad" & Chr(1) & "380=5" & Chr(1). The message type is
            ' not part of the result. These tags are the ones Details and RejectReason read back.
            Return "58=" & sRejectDetails & Chr(1) & "380=" & nRejectReason & Chr(1)
        Catch emError As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(emError, Err.Number, Err.Description, emError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

End Class
