' Identifies the library to the host through a fixed ID, name and menu category, and hands
' error-log setup to ZenveLor.modOTError. Every member uses the same guard: the Catch filter
' passes the native exception pointers to FilterNativeException. Only when that returns True is
' the exception logged, with the text it leaves in sEF appended. A getter that catches falls
' through and returns 0 or Nothing.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemsLib
    Inherits CLibraryBase

    Public Overrides Sub InitError(ByVal sPath As String, ByVal sLogFile As String)

        Const sPROC As String = "InitError"

        Dim sEF As String = String.Empty

        Try
            ' Path and log file name are passed on unchanged; modOTError does the setup itself.
            Call ZenveLor.modOTError.InitError(sPath, sLogFile)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEF)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEF, False)
        End Try
    End Sub

    ''' <summary>
    ''' Fixed at 0; nothing in this class computes or reads it.
    ''' </summary>
    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Const sPROC As String = "LibraryID"

            Dim sEF As String = String.Empty

            Try
                'must be unique
                Return 0
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEF)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                         "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEF, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Const sPROC As String = "Name"

            Dim sEF As String = String.Empty

            Try
                ' Constant text, the same on every call; no state is read.
                Return "Gap Trader Systems & Indicators"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEF)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                         "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEF, False)
            End Try
        End Get

    End Property

    Public Overrides ReadOnly Property MenuCategory() As String
        Get
            Const sPROC As String = "MenuCategory"

            Dim sEF As String = String.Empty

            Try
                ' Constant category text; the host groups the library's entries under whatever is
                ' returned here.
                Return "Gap Trader"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEF)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                         "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEF, False)
            End Try

        End Get
    End Property

End Class
