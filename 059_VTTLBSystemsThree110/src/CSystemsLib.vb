' Describes this library of trading systems to the host. It exposes a fixed library ID, a display
' name and a menu category, and it forwards error-log setup to modOTError. Every member wraps its
' body in the same native-exception filter, so any failure that the filter accepts is logged
' rather than thrown.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemsLib
    Inherits CLibraryBase

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Passes the log path and file name straight to modOTError.InitError; a failure there is
    ''' logged and not rethrown.
    ''' </summary>
    Public Overrides Sub InitError(ByVal sPath As String, ByVal sLogFile As String)
        Dim sErrNative As String
        sErrNative = String.Empty
        Try
            modOTError.InitError(sPath, sLogFile)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrNative, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Dim sErrNative As String

            sErrNative = String.Empty
            Try
                ' The host reads this constant to tell this library apart from others; it is the
                ' same on every call.
                LibraryID = 229
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrNative)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                         "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrNative, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sErrNative As String

            sErrNative = String.Empty
            Try
                ' Display name shown by the host for this library.
                Name = "TALNERIA Systems 3"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrNative)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                         "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrNative, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Always returns "TALNERIA", the menu grouping for this library's systems.
    ''' </summary>
    Public Overrides ReadOnly Property MenuCategory() As String
        Get
            Dim sErrNative As String

            sErrNative = String.Empty
            Try
                MenuCategory = "TALNERIA"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrNative)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                         "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrNative, False)
            End Try
        End Get
    End Property

End Class
