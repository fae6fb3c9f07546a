' Identifies this library by a fixed numeric ID and a display name, and forwards error-log setup
' to the shared ZenveLor error module. Each member wraps its work in the same native-exception
' filter and logging pattern used by the system classes.
Option Strict On
Option Explicit On

Imports ZenveLor

Public Class CSystemsLib
    Inherits CLibraryBase

    ''' <summary>
    ''' Public so that other code can read the same value that LibraryID reports.
    ''' </summary>
    Public Const gnLibraryID As Integer = 250

    Public Overrides Sub InitError(sPath As String, sLogFile As String)
        Dim sNativeError As String = String.Empty

        Try
            ' The path and log file name are passed through unchanged to the shared error module.
            Call ZenveLor.modOTError.InitError(sPath, sLogFile)
        Catch e As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            ' A failure during log setup is itself logged, but only when the native-exception
            ' filter accepts it; otherwise the exception propagates.
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property LibraryID As Integer
        Get
            Dim sNativeError As String = String.Empty

            Try
                LibraryID = gnLibraryID
            Catch e As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Dim sNativeError As String = String.Empty

            Try
                Name = "Ichimoku Cloud Module"
            Catch e As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
            End Try
        End Get
    End Property
End Class
