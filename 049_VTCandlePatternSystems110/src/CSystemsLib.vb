' Identifies the candlestick pattern system library to the host through three fixed values: a
' numeric ID, a display name and a menu category. Each getter returns a constant and logs filtered
' native exceptions instead of throwing them.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.modConstants
Imports ZenveLor.modDPUtils
Imports ZenveLor.modMain

Public Class CSystemsLib
    Inherits CLibraryBase

    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                'unique ID for candlestick pattern system list
                LibraryID = 208

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ' When the filter accepts the exception, it is logged with the native info and the
                ' getter returns 0.
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                'used to identify this library in the UI
                Name = "Candlestick Pattern Systems"

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property MenuCategory() As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' Short category key, returned unchanged on every call and separate from the
                ' longer display name above.
                MenuCategory = "CPS"

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

End Class
