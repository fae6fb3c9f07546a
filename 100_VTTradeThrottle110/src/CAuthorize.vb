' Grants authorization to any customer number by returning True; if FilterNativeException accepts
' an exception, LogError records it and the function falls through to its default False.
Imports ZenveLor

Public Class CAuthorize
    Implements ISDKAuthorize

    Public Function Authorized(ByVal nCustNum As Integer) As Boolean Implements ISDKAuthorize.Authorized
        Dim sNativeErrorDetails As String = String.Empty

        Try
            Return True
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorDetails)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrorDetails, False)
        End Try
    End Function
End Class
