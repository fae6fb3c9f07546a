' Exposes modOTError's error functions as instance methods of CNeuralNetworkLib. Each method
' forwards its arguments unchanged and wraps the call in the same filtered Try, logging with
' native details only when FilterNativeException returns True. The class has no fields of its own,
' so the error state that ErrorOccurred reads and ResetError clears is kept by modOTError.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CNeuralNetworkLib

    Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
        Dim sNativeInfo As String = String.Empty

        Try
            Call modOTError.InitError(sPath, sLogFileName)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Returns modOTError.ErrorOccurred. If that call faults and is caught, the result is False,
    ''' the Boolean default, because the return variable was never assigned.
    ''' </summary>
    Function ErrorOccurred() As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            ErrorOccurred = modOTError.ErrorOccurred()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Sub ResetError()
        Dim sNativeInfo As String = String.Empty

        Try
            Call modOTError.ResetError()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Sub TestErrorHandling(ByVal bErrorHasBeenSolved As Boolean)
        Dim sNativeInfo As String = String.Empty

        Try
            ' IIf evaluates both branches and returns Object, hence the CInt. True raises error
            ' number -1 and False raises -2, with the source string used as it stands. The raised
            ' error goes through the same filter, so whether it is logged depends on
            ' FilterNativeException.
            Err.Raise(CInt(IIf(bErrorHasBeenSolved, -1, -2)), "CVotingEngineLib.TestErrorHandling", "Testing error handling")
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Sub AddFilterException(ByVal sExceptionTypeName As String)
        Dim sNativeInfo As String = String.Empty

        Try
            Call modOTError.AddFilterException(sExceptionTypeName)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Overload that also forwards nErrorNr. How the two overloads differ in matching is decided by
    ''' modOTError.
    ''' </summary>
    Sub AddFilterException(ByVal sExceptionTypeName As String, ByVal nErrorNr As Integer)
        Dim sNativeInfo As String = String.Empty

        Try
            Call modOTError.AddFilterException(sExceptionTypeName, nErrorNr)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

End Class
