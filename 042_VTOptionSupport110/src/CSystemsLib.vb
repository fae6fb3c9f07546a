' Presents the option module to its host as a library: it sets up error logging and reports a
' fixed ID and name. Every member wraps its work in the same filtered catch, which logs the
' exceptions the filter accepts and lets the others propagate.
Option Strict On

Imports System.Runtime.InteropServices
Imports ZenveLor
Public Class CSystemsLib
    Inherits CLibraryBase

    ''' <summary>
    ''' Passes the path and log file name to modOTError, so this library's later errors are logged
    ''' there.
    ''' </summary>
    Public Overrides Sub InitError(ByVal sPath As String, _
                                     ByVal sLogFile As String)
        Dim sNativeStack As String = String.Empty

        Try
            modOTError.InitError(sPath, sLogFile)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub


    ''' <summary>
    ''' Returns the fixed ID 0 in every case.
    ''' </summary>
    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Dim sNativeStack As String = String.Empty

            Try
                Return 0

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property


    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sNativeStack As String = String.Empty

            Try
                Return "Option Module"

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property
End Class
