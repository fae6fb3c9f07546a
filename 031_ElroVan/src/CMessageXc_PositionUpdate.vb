''' <summary>
''' Represents the "Xc" message, which carries one position update in field 9757 and its account in
''' field 1. The shared CreateMsg builds that two-field text from a CGXTPosition and leaves the
''' encoding of the position itself to the position object. ToString reads field 9757 back for
''' display. The type code, the name and four Boolean switches are fixed CMessage overrides, all
''' switches False, and Position exposes the private moPosition field. Each member catches an
''' exception only when ZenveLor.modOTError.FilterNativeException accepts it, logs it, and then
''' returns its type's default value.
''' </summary>
Public Class CMessageXc_PositionUpdate
    Inherits CMessage

    ''' <summary>
    ''' This is the backing value for Position, which returns this same object reference.
    ''' </summary>
    Private moPosition As CGXTPosition


#Region "CMessage Method Implementation"
    Public Overrides ReadOnly Property MsgType() As String
        Get
            Dim ISZ_NATIVE_EXCEPTION_STACK As String = String.Empty
            Try

                ' This two-letter code is the only value that separates this type from the "Xa"
                ' and "Xb" classes beside it.
                Return "Xc"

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

                Return "Xc-PositionUpdate"

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ISZ_NATIVE_EXCEPTION_STACK)
                ' Once logged, the getter ends without a Return and yields Nothing.
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                    & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ISZ_NATIVE_EXCEPTION_STACK, False)
            End Try
        End Get
    End Property

    Public Overrides Function ToString() As String
        Dim ISZ_NATIVE_EXCEPTION_STACK As String = String.Empty
        Try

            ' Only field 9757 is read here, labelled "PositionUpdate: ". The account in field 1 is
            ' not added to this label text.
            Return ToStringBase("PositionUpdate: " & GetField("9757"))

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ISZ_NATIVE_EXCEPTION_STACK)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ISZ_NATIVE_EXCEPTION_STACK, False)
        End Try
    End Function

    ''' <summary>
    ''' This is fixed at False for every instance, as are the three switches that follow.
    ''' </summary>
    Public Overrides ReadOnly Property StoreForResend() As Boolean
        Get
            Dim ISZ_NATIVE_EXCEPTION_STACK As String = String.Empty
            Try

                Return False

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ISZ_NATIVE_EXCEPTION_STACK)
                ' If the filter accepts the exception, it is logged and the getter yields False.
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

    Public ReadOnly Property Position() As CGXTPosition
        Get
            Dim ISZ_NATIVE_EXCEPTION_STACK As String = String.Empty
            Try
                Return moPosition
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ISZ_NATIVE_EXCEPTION_STACK)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                    & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ISZ_NATIVE_EXCEPTION_STACK, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds the wire text for an Xc message: the position's own encoding under tag 9757, then the
    ''' position's account under tag 1, with each pair ending in Chr(1). bRT is the caller's only
    ''' choice and is forwarded as the third argument; the other three arguments are fixed at False,
    ''' False and True. For example, a position encoding as P with Account A gives "9757=P", Chr(1),
    ''' "1=A", Chr(1).
    ''' </summary>
    Public Shared Function CreateMsg(ByVal oPosition As CGXTPosition, ByVal bRT As Boolean) As String
        Dim ISZ_NATIVE_EXCEPTION_STACK As String = String.Empty
        Try
            ' oPosition must not be Nothing, because both the CreateMsg call and the Account read
            ' use it. A Nothing argument raises NullReferenceException, which goes to the filtered
            ' catch below.
            Return "9757=" & oPosition.CreateMsg(False, False, bRT, True) _
                            & Chr(1) & "1=" & oPosition.Account & Chr(1)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ISZ_NATIVE_EXCEPTION_STACK)
            ' After logging, the function returns Nothing. In VB, the & operator treats Nothing as
            ' an empty string, so a caller that concatenates the result adds no text for this
            ' message.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ISZ_NATIVE_EXCEPTION_STACK, False)
        End Try
    End Function
End Class
