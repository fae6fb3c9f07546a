' COM-facing wrapper whose methods forward to the error module ZenveLor.modOTError. Each call runs
' inside a Try whose When clause passes the exception pointers and a string to
' FilterNativeException. Only exceptions for which that filter returns True are caught and sent to
' LogError; all others propagate to the COM caller.
Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError

''' <summary>
''' The two GUIDs fix the COM class and interface identities that clients bind to.
''' </summary>
<ComClass("1908B030-3FE2-41C8-8748-F8E29F13F2A1", "8E7C312E-C490-4F1A-8521-7B8B79D36F52")> _
Public Class CPatternsLib

Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
Dim sNatExcpInfo As String

' Starting from an empty string means the log gets an empty native section if the filter adds
' nothing.
sNatExcpInfo = String.Empty
    ' A When filter runs before the stack unwinds, so GetExceptionPointers still refers to the
    ' exception being thrown.
    Try
        ZenveLor.modOTError.InitError(sPath, sLogFileName)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNatExcpInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatExcpInfo, False)
    End Try
End Sub

Public Function ErrorOccurred() As Boolean
Dim sNatExcpInfo As String

sNatExcpInfo = String.Empty
    Try
        ' If an exception is caught here, the function returns its default value, False.
        ErrorOccurred = ZenveLor.modOTError.ErrorOccurred()
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNatExcpInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatExcpInfo, False)
    End Try
End Function

Public Sub ResetError()
Dim sNatExcpInfo As String

sNatExcpInfo = String.Empty
    Try
        ZenveLor.modOTError.ResetError()
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNatExcpInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatExcpInfo, False)
    End Try
End Sub

''' <summary>
''' NoInlining and NoOptimization keep this method as its own stack frame.
''' </summary>
<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
Public Sub TestErrorHandling(ByVal bErrorHasBeenSolved As Boolean)
Const sMOD_NAME As String = "CPatternsLib.TestErrorHandling"
Dim sNatExcpInfo As String

sNatExcpInfo = String.Empty
    Try
        ' True raises error number -1 and False raises -2; the raised error reaches the filter
        ' like any other exception.
        Err.Raise(CInt(IIf(bErrorHasBeenSolved, -1, -2)), sMOD_NAME, "Testing error handling")
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNatExcpInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatExcpInfo, False)
    End Try
End Sub

End Class
