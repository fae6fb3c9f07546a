' Forwards error-log setup, error-state queries and exception-filter registration to modOTError,
' and offers a test that raises an error on purpose. FilterNativeException is evaluated inside
' each When clause, so Marshal.GetExceptionPointers runs while the exception is still being
' dispatched, before the stack unwinds. The text passed in sNativeExceptionInfo is appended after
' the managed stack trace in the logged message.
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Public entry points that forward to modOTError in ZenveLor. Each wrapper logs its own failure
''' only when FilterNativeException accepts it; otherwise the exception reaches the caller.
''' </summary>
Public Module modErrorLanguage

#Region "Error handling"
    '==========================================================================
    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
        ' This starts empty, so the log text has a defined value even when the filter adds
        ' nothing.
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            modOTError.InitError(sPath, sLogFileName)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

    End Sub

    Public Function ErrorOccurred() As Boolean
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            ' If the call throws and the filter accepts the exception, the return value is never
            ' assigned and the function returns False.
            ErrorOccurred = modOTError.ErrorOccurred()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

    End Function

    Public Sub ResetError()
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            modOTError.ResetError()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

    End Sub

    Public Sub TestErrorHandling(ByVal bErrorHasBeenSolved As Boolean)
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            ' IIf evaluates both branches and returns Object, so CInt is needed. For example, True
            ' raises error number -1 and False raises -2. Err.Raise always throws, so every call
            ' goes through the filter and, when the filter accepts, the logging path.
            Err.Raise(CInt(IIf(bErrorHasBeenSolved, -1, -2)), "modErrorLanguage.TestErrorHandling", "Testing error handling", vbNullString, vbNullString)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

    End Sub

    Public Sub AddFilterException(ByVal sExceptionTypeName As String)
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            ' The type name is passed through unchanged, and this overload supplies no error
            ' number.
            modOTError.AddFilterException(sExceptionTypeName)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

    End Sub

    Public Sub AddFilterException(ByVal sExceptionTypeName As String, ByVal nErrorNr As Integer)
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            ' This works like the one-argument overload but also forwards nErrorNr to modOTError.
            modOTError.AddFilterException(sExceptionTypeName, nErrorNr)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub
#End Region

End Module
