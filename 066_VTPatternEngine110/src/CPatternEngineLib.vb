Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' Exposes error handling setup and re-initialization of this server to applications.
''' </summary>
<Microsoft.VisualBasic.ComClass("499732FE-623B-46E3-983C-A3293DEE0BA0", "227251E6-D325-4973-BBC4-526502C1ECFB")> _
Public Class CPatternEngineLib

#Region "Error Handling"
    ''' <summary>
    ''' Initializes this LIB's OTError handler (e.g. sets log file path and name)
    ''' </summary>
    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
        Const sPROC As String = "InitError"

        Dim sEx As String = String.Empty

        Try

            ' Errors raised while setting up logging are logged through the same handler that is
            ' being initialized.
            ZenveLor.modOTError.InitError(sPath, sLogFileName)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sEx)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
        End Try
    End Sub

    ''' <summary>
    ''' Re-initializes dependencies if necessary
    ''' </summary>
    Public Sub ReInitialize()
        Const sPROC As String = "ReInitialize"

        Dim sEx As String = String.Empty

        Try
            ' goSecurity is shared across the library. When it has not been created, this call
            ' does nothing and raises no error.
            If Not goSecurity Is Nothing Then
                goSecurity.Initialize()
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sEx)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns TRUE if an error has occurred and is pending; FALSE otherwise
    ''' </summary>
    Public Function ErrorOccurred() As Boolean
        Const sPROC As String = "ErrorOccurred"

        Dim sEx As String = String.Empty

        Try
            ' If the filter catches an error here, False is returned, so a failure reads as no
            ' pending error.
            ErrorOccurred = ZenveLor.modOTError.ErrorOccurred()

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sEx)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
        End Try
    End Function

    ''' <summary>
    ''' Resets any error pending if one has occurred.
    ''' </summary>
    Public Sub ResetError()
        Const sPROC As String = "ResetError"

        Dim sEx As String = String.Empty

        Try
            ' Failures are logged after the reset, so they can leave a new error pending.
            ZenveLor.modOTError.ResetError()

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sEx)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
        End Try
    End Sub

    ''' <summary>
    ''' Raises an error 
    ''' </summary>
    ''' <param name="bErrorHasBeenSolved">Set to TRUE to raise 'recoverable' error; FALSE to simulate non-recoverable error</param>
    Public Sub TestErrorHandling(ByVal bErrorHasBeenSolved As Boolean)
        Const sPROC As String = "TestErrorHandling"

        Dim sEx As String = String.Empty

        Try
            ' True raises -1 for a recoverable error and False raises -2 for a non-recoverable
            ' one. IIf returns Object, hence the CInt. The raised error goes through the same
            ' filter and LogError path as a real failure.
            Err.Raise(CInt(IIf(bErrorHasBeenSolved, -1, -2)), "CPatternEngineLib.TestErrorHandling", "Testing error handling")
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sEx)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
        End Try
    End Sub
#End Region


End Class
