' Models the sequence-reset message, type "4". Its constant properties report False for storing
' for resend, reprocessing possible duplicates, main-account-file logging and OATS logging. Its
' per-message data is the gap-fill flag in field 123 and the new sequence number in field 36, both
' read through the inherited GetField. ToString shows both raw texts, GapFill and NewSeqNumber
' parse them, and the shared CreateMsg writes them in the same tag=value form. Option Compare Text
' makes the StrComp call in this file compare without regard to case.
Option Compare Text

''' <summary>
''' Each member uses the same filtered catch as the other message classes. When a failure is caught
''' and logged, the member returns the default of its type: Nothing, False or 0.
''' </summary>
Public Class CMessage4_SequenceReset
    Inherits ElroVan.CMessage

    Public Overrides ReadOnly Property MsgType() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return "4"
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property Name() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return "4-SequenceReset"
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property StoreForResend() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Unlike the reject class, this type reports False here.
                Return False
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' No UniquePossibleDupeKey override exists in this class, and this property reports False.
    ''' </summary>
    Public Overrides ReadOnly Property ReProcessPossibleDupes() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return False
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property LogInMainAccountFile() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return False
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property LogForOATS() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return False
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Function ToString() As String
        Dim sNativeInfo As String = String.Empty
        Try
            ' Both fields are shown as stored text, not parsed. This lets a message whose field 36
            ' is not numeric still be printed, even though NewSeqNumber would fail on it.
            Return ToStringBase("GapFill: " & GetField("123") & ", NewSeqNr: " & GetField("36"))
        Catch emError As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(emError, Err.Number, Err.Description, emError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public ReadOnly Property GapFill() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' StrComp without a Compare argument follows Option Compare Text, so "Y" and "y"
                ' both give True. "N", an empty field or any other text give False.
                Return (StrComp(GetField("123"), "Y") = 0)
            Catch emError As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(emError, Err.Number, Err.Description, emError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property NewSeqNumber() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' No fallback text is passed to GetField here, unlike the reject class's
                ' RejectReason. Text such as "1043" gives 1043, while empty or non-numeric text
                ' makes CInt throw; if the filter catches that, the getter logs and returns 0.
                Return CInt(GetField("36"))
            Catch emError As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(emError, Err.Number, Err.Description, emError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Shared Function CreateMsg(ByVal bGapFill As Boolean, ByVal nNewSeqNumber As Integer) As String
        Dim sNativeInfo As String = String.Empty
        Try
            ' Field 36 comes first, then 123, each ended by Chr(1). For example, CreateMsg(True,
            ' 1043) gives "36=1043" & Chr(1) & "123=Y" & Chr(1). The flag is written as "Y" or
            ' "N", so GapFill reads back the Boolean that went in.
            Return "36=" & nNewSeqNumber & Chr(1) & "123=" & VelnoMex.modUtility.TIIf(bGapFill, "Y", "N") & Chr(1)
        Catch emError As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(emError, Err.Number, Err.Description, emError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

End Class
