' Describes the library as a whole to the host through CLibraryBase overrides: error-log setup
' plus a fixed numeric ID, display name and menu category. Each member wraps its work in the same
' filtered catch used by the system classes.
Imports System.Runtime.InteropServices

Public Class CSystemsLib
    Inherits ZenveLor.CLibraryBase

    ' SuperClass overrides:

    Public Overrides Sub InitError( _
            ByVal sPath As String, _
            ByVal sLogFile As String)
        Dim sNativeInfo As String = String.Empty

        Try
            ' Hands the log path and file name straight to modOTError, whose LogError is called by
            ' every catch block in these classes.
            ZenveLor.modOTError.InitError(sPath, sLogFile)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ' Library ID
    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' The getter returns the constant 214 on every call.
                LibraryID = 214
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

    ' Library Name
    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' A fixed display string, independent of any system registered in the library.
                Name = "ARM Support Systems and Indicators"
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

    ' Menu category:
    Public Overrides ReadOnly Property MenuCategory() As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' The same ARM prefix appears in the Gap Breakout system's description and short
                ' name.
                MenuCategory = "ARM"
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

End Class
