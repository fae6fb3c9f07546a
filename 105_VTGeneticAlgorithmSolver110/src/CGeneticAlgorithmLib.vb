' Exposes the shared error log (modOTError) through an instance class, so its members can be
' called on an object. Each member passes straight to the matching modOTError routine inside a
' Try. The Try's exception filter asks modOTError.FilterNativeException to gather native exception
' details. When the filter accepts, the exception is written to the log with its managed stack
' trace followed by that native information, and the last LogError argument is False.
Imports System.Runtime.InteropServices

''' <summary>
''' The error log of the genetic-algorithm solver, which the voting engine's library sets up and
''' reads with those of the other parts (goGeneticAlgorithmLib).
''' </summary>
Public Class CGeneticAlgorithmLib

    Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
        Dim sNativeInfo As String = String.Empty

        Try
            Call modOTError.InitError(sPath, sLogFileName)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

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

    Sub AddFilterException(ByVal sExceptionTypeName As String, ByVal nErrorNr As Integer)
        Dim sNativeInfo As String = String.Empty

        Try
            Call modOTError.AddFilterException(sExceptionTypeName, nErrorNr)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

End Class
