' Describes the library to the host through a fixed numeric id and a display name, and passes
' error-log setup on to the shared error module. Each member runs inside the same native-exception
' filter; if an exception is caught, a getter returns its type's default instead of the value.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemsLib
    Inherits ZenveLor.CLibraryBase

    ''' <summary>
    ''' Returned unchanged by LibraryID.
    ''' </summary>
    Public Const gnLibraryID As Integer = 249

    ''' <summary>
    ''' Passes the path and log file name straight to the shared error module's setup routine.
    ''' </summary>
    Public Overrides Sub InitError(ByVal sPath As String, ByVal sLogFile As String)

        Dim sNativeInfo As String = String.Empty

        Try
            Call ZenveLor.modOTError.InitError(sPath, sLogFile)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                LibraryID = gnLibraryID
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property
    ''' <summary>
    ''' Returns the fixed display name of the library.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Name = "Intrinsic Trend"
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property
End Class
