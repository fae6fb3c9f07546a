' Exposes an error module's initialise, query and reset calls to COM clients, plus a method that
' raises a test error. Every public member wraps its one call in the same Try block. Its exception
' filter runs before the stack unwinds, so Marshal.GetExceptionPointers still describes the live
' exception. Only exceptions the filter accepts reach LogError; the rest propagate to the caller.
Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError

''' <summary>
''' The two GUIDs are the class and interface identifiers that COM clients bind to, so changing them
''' breaks existing callers.
''' </summary>
<ComClass("693D407B-36A2-402A-8C91-0F0FA66E824A", "7C171708-6B50-4774-98BA-9C3643815506")>
Public Class CPatternsLib

    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
        Const sFUNCTION_NAME As String = "InitError"
        Dim sNativeInfo As String = String.Empty

        Try
            ZenveLor.modOTError.InitError(sPath, sLogFileName)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Function ErrorOccurred() As Boolean
        Const sFUNCTION_NAME As String = "ErrorOccurred"
        Dim sNativeInfo As String = String.Empty

        Try
            ' When the filter accepts an exception, nothing is assigned here, so the function
            ' returns the default False.
            ErrorOccurred = ZenveLor.modOTError.ErrorOccurred()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Sub ResetError()
        Const sFUNCTION_NAME As String = "ResetError"
        Dim sNativeInfo As String = String.Empty

        Try
            ZenveLor.modOTError.ResetError()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub TestErrorHandling(ByVal bErrorHasBeenSolved As Boolean)
        Const sFUNCTION_NAME As String = "TestErrorHandling"
        Dim sNativeInfo As String = String.Empty

        Try
            ' IIf yields an Object, hence the CInt. The error number is -1 when the error has been
            ' solved and -2 otherwise, and Err.Number in the handler holds that value.
            Err.Raise(CInt(IIf(bErrorHasBeenSolved, -1, -2)), "CPatternsLib." & sFUNCTION_NAME, "Testing error handling")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

End Class
