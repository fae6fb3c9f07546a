' Describes this systems library to its host through overrides of ZenveLor.CLibraryBase: a fixed
' numeric ID, a display name, a menu category, and an error-setup hook that hands a path and a log
' file on to modOTError. Each member runs inside the same guard. Its Catch has a When filter that
' calls FilterNativeException with the current exception pointers and sNativeInfo, then logs the
' managed stack followed by sNativeInfo through LogError. An exception the filter does not accept
' is not caught here and goes on to the caller.
Imports System.Runtime.InteropServices

Public Class CSystemsLib
    Inherits ZenveLor.CLibraryBase
    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                LibraryID = 207
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Sub InitError(ByVal sPath As String, ByVal sLogFile As String)
        Dim sNativeInfo As String = String.Empty
        Try
            ' Both arguments are forwarded unchanged; nothing here checks them first.
            ZenveLor.modOTError.InitError(sPath, sLogFile)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Fixed display name. It is kept separate from the menu group "TALNERIA" returned by
                ' MenuCategory.
                Name = "TALNERIA Systems"
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property MenuCategory() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                MenuCategory = "TALNERIA"
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
End Class
