' Exposes the error-log routines of modOTError through this library's module: each public member
' forwards its arguments to the same-named modOTError member. Every call is wrapped so that an
' exception accepted by FilterNativeException is logged with its stack trace and the native
' details in sHiddenMsg instead of propagating, while exceptions the filter rejects reach the
' caller unchanged. Callers therefore cannot tell from these members alone whether forwarding
' succeeded.
Imports ZenveLor

Public Module modDalviTia

    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)

        Dim sHiddenMsg As String = String.Empty

        Try
            Call modOTError.InitError(sPath, sLogFileName)
        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sHiddenMsg)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHiddenMsg, False)
        End Try

    End Sub

    ''' <summary>
    ''' When the forwarded call throws and the filter catches it, the result stays unassigned and
    ''' the function returns False.
    ''' </summary>
    Public Function ErrorOccurred() As Boolean

        Dim sHiddenMsg As String = String.Empty

        Try
            ErrorOccurred = modOTError.ErrorOccurred()
        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sHiddenMsg)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHiddenMsg, False)
        End Try

    End Function

    Public Sub ResetError()

        Dim sHiddenMsg As String = String.Empty

        Try
            Call modOTError.ResetError()
        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sHiddenMsg)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHiddenMsg, False)
        End Try

    End Sub

    Public Sub AddFilterException(ByVal sExceptionTypeName As String)

        Dim sHiddenMsg As String = String.Empty

        Try
            Call modOTError.AddFilterException(sExceptionTypeName)
        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sHiddenMsg)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHiddenMsg, False)
        End Try

    End Sub

    ''' <summary>
    ''' Same forwarding as the one-argument overload, passing nErrorNr along with the type name.
    ''' </summary>
    Public Sub AddFilterException(ByVal sExceptionTypeName As String, ByVal nErrorNr As Integer)

        Dim sHiddenMsg As String = String.Empty

        Try
            Call modOTError.AddFilterException(sExceptionTypeName, nErrorNr)
        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sHiddenMsg)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHiddenMsg, False)
        End Try

    End Sub

End Module
