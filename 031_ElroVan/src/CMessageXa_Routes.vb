''' <summary>
''' Represents the message with type code "Xa", whose field 9757 holds a list of key=value pairs
''' separated by semicolons. The type code, the display name and four Boolean switches are fixed
''' CMessage overrides, and all four switches return False. ToString and GetRoutes both read that
''' same field through the inherited GetField. ToString prints the field as raw text, while
''' GetRoutes parses it into a dictionary. Every member wraps its body in the same filtered catch,
''' which logs through ZenveLor.modOTError.
''' </summary>
Public Class CMessageXa_Routes
    Inherits CMessage

#Region "CMessage Method Implementation"
    Public Overrides ReadOnly Property MsgType() As String
        Get
            ' The exception filter receives this local, and the catch appends it to the logged
            ' trace under a NATIVE EXCEPTION INFO/STACK heading. It starts empty so the log text
            ' stays well formed when the filter adds nothing.
            Dim ISZ_NATIVE_EXCEPTION_STACK As String = String.Empty
            Try

                Return "Xa"

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ISZ_NATIVE_EXCEPTION_STACK)
                ' This catch runs only when FilterNativeException returns True; any other
                ' exception propagates to the caller. After logging, control reaches End Get with
                ' no Return, so the getter yields Nothing.
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                    & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ISZ_NATIVE_EXCEPTION_STACK, False)
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property Name() As String
        Get
            Dim ISZ_NATIVE_EXCEPTION_STACK As String = String.Empty
            Try

                Return "Xa-Routes"

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ISZ_NATIVE_EXCEPTION_STACK)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                    & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ISZ_NATIVE_EXCEPTION_STACK, False)
            End Try
        End Get
    End Property

    Public Overrides Function ToString() As String
        Dim ISZ_NATIVE_EXCEPTION_STACK As String = String.Empty
        Try

            ' The raw text of field 9757 is labelled "Routes: " and passed to the inherited
            ' ToStringBase. Nothing is parsed here, so route text that GetRoutes would reject
            ' still prints.
            Return ToStringBase("Routes: " & GetField("9757"))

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
                ' Once logged, the Boolean getter ends without a Return and so yields False.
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

    ''' <summary>
    ''' Parses field 9757 into a dictionary keyed by the text before each '='. For example,
    ''' "A=1;B=2" gives A→1 and B→2, while "A=1=9" keeps only "1", because just the second piece of
    ''' the split is used.
    ''' </summary>
    Public Function GetRoutes() As Dictionary(Of String, String)
        Dim ISZ_NATIVE_EXCEPTION_STACK As String = String.Empty
        Try
            Dim persons() As String
            Dim colPersons() As String
            Dim Accounts As New Dictionary(Of String, String)
            Dim sPersons As String = GetField("9757")
            Dim i As Integer

            ' Splitting on ';' always yields at least one element. An empty field, or a trailing
            ' ';', therefore produces an empty entry that still reaches the '=' split below.
            colPersons = sPersons.Split(";"c)
            For i = 0 To colPersons.Length - 1
                ' An entry with no '=' splits into one piece, so reading persons(1) throws
                ' IndexOutOfRangeException, which goes to the filtered catch.
                persons = colPersons(i).Split("="c)
                ' Dictionary.Add throws ArgumentException on a repeated key, using the default
                ' ordinal, case-sensitive string comparison. For example, "A=1;A=2" fails instead
                ' of keeping either value.
                Accounts.Add(persons(0), persons(1))
            Next i

            Return Accounts

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ISZ_NATIVE_EXCEPTION_STACK)
            ' After logging, the function returns Nothing, not a partly filled dictionary.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ISZ_NATIVE_EXCEPTION_STACK, False)
        End Try
    End Function
#End Region

End Class
